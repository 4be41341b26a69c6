' Reads offices, commercial executives and system users from SQL Server and returns them as
' XmlDocument, and writes executive office assignments and system-user rows. Read methods build
' T-SQL text, usually ending in FOR XML, and pass it to a GSQL instance; that instance is built
' from getEmpresaBDat() or from gsConexion, depending on the method. Failures come back as a
' RESPUESTA document carrying an ERROR code and a DESCRIPCION, not as exceptions.
' EjecucionComercial runs SP_Comerciales and then SP_ADDOficinaComercial once per office on one
' transactional command, and commits only if every call reports 0. Option Strict Off permits the
' late-bound attribute access and implicit conversions used below.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Xml
Partial Public Class FRNKatios

#Region "Oficinas "

    ''' <summary>
    ''' Funcion que devuelve la informacion parametrizada de las oficinas
    ''' </summary>
    Public Function get_OficinasXUsuario(ByVal idKatios As String, ByVal isTDoc As String, ByVal isNDoc As String) As System.Xml.XmlDocument
        Dim lNroRegistros As Long
        Dim sDescripcionError As String
        Dim sSql As String
        Dim xRta As System.Xml.XmlDocument

        ' The company database string comes from getEmpresaBDat(), not gsConexion; the list of
        ' offices is read from that database.
        Dim sCadenaConexion As String = getEmpresaBDat()

        Dim objFachada As New GSQL(sCadenaConexion)

        xRta = New System.Xml.XmlDocument()

        sSql &= " SELECT ISNULL(ofi.OFCodigo,'') as OFCodigo, ISNULL(ofi.IdKatios ,'') as IdKatios ,ISNULL(ofi.OFUbicacion ,'') as OFUbicacion, "
        sSql &= " ISNULL(ofi.OFTDocGerente  ,'') as OFTDocGerente, "
        sSql &= " ISNULL(ofi.OFNDocGerente ,'') as OFNDocGerente,ISNULL(ofi.OFTelefono ,'') as OFTelefono, "
        sSql &= " ISNULL(ofi.OFNombre ,'') as OFNombre,ISNULL(ofi.OFDireccion ,'') as OFDireccion, "
        ' Each subquery resolves one level of the office's ClaEmpresas classification: a level-1
        ' row has Nivel2 and Nivel3 equal to 0, and a level-2 row has Nivel3 equal to 0. Level 3
        ' needs a nonzero Nivel3, so an office with Nivel3 '00' gets '' for Nivel3. ISNULL turns a
        ' missing match into ''.
        sSql &= " ISNULL((SELECT Descripcion FROM ClaEmpresas WHERE Nivel1 = ofi.Nivel1 AND IdKatios= ofi.IdKatios AND CAST(Nivel2 AS INT)='0' AND CAST(Nivel3 AS INT) ='0' ), '')AS Nivel1, "
        sSql &= " ISNULL((SELECT Descripcion FROM ClaEmpresas WHERE Nivel1 = ofi.Nivel1 AND IdKatios= ofi.IdKatios AND Nivel2=ofi.Nivel2  AND CAST(Nivel3 AS INT) ='0' ),'') AS Nivel2,"
        sSql &= " ISNULL((SELECT Descripcion FROM ClaEmpresas WHERE Nivel1 = ofi.Nivel1 AND IdKatios= ofi.IdKatios AND Nivel2=ofi.Nivel2 AND Nivel3 =ofi.Nivel3 AND CAST(Nivel3 AS INT) <> '0'),'')AS Nivel3"
        sSql &= " FROM Oficinas ofi WITH(NOLOCK) "

        ' The INNER JOIN is added only when both the document type and the number are non-blank.
        ' It limits the result to offices linked to that user in OficinasXUsuario. If either value
        ' is blank, every office of idKatios is returned.
        If Not (isTDoc.Trim.Equals(String.Empty) OrElse isNDoc.Trim.Equals(String.Empty)) Then
            sSql &= " INNER JOIN OficinasXUsuario oxu WITH(NOLOCK) on ofi.IdKatios = oxu.IDKatios AND ofi.OFCodigo = oxu.OFCodigo AND oxu.TDoc = '" & Replace(isTDoc, "'", "''") & "' AND oxu.NDoc = '" & Replace(isNDoc, "'", "''") & "'"
        End If

        ' Single quotes are doubled so the value stays inside the SQL string literal; the same
        ' pattern is used for every concatenated value in this class.
        sSql &= " WHERE ofi.idKatios = '" & Replace(idKatios, "'", "''") & "' "

        sSql &= " ORDER BY ofi.OFNombre ASC "

        ' With FOR XML AUTO, each row becomes an element named after the alias ofi, and the
        ' selected columns become its attributes.
        sSql &= " FOR XML AUTO, TYPE "


        ' GSQL fills the record count and the error text, but neither is checked here; the
        ' document is returned as GSQL produced it.
        xRta = objFachada.sql_SeleccionRegistrosXML(sSql, lNroRegistros, sDescripcionError)

        Return xRta

    End Function

    ''' <summary>
    ''' Retorna una lista las Oficinas existentes
    ''' </summary>
    Public Function get_ListaOficinas(ByVal idKatios As String, ByVal isIdOficina As String, ByVal isTDoc As String, ByVal isNDoc As String, ByVal bActivas As Boolean) As System.Xml.XmlDocument
        Dim lNroRegistros As Long
        Dim sDescripcionError As String
        Dim sSql As String
        Dim xRta As System.Xml.XmlDocument
        Dim sCadenaConexion As String = getEmpresaBDat()
        Dim objFachada As New GSQL(sCadenaConexion)
        xRta = New System.Xml.XmlDocument()
        sSql &= " SELECT ISNULL(ofi.OFCodigo,'') as OFCodigo, ISNULL(ofi.IdKatios ,'') as IdKatios ,ISNULL(ofi.OFUbicacion ,'') as OFUbicacion, "
        sSql &= " ISNULL(ofi.OFTDocGerente  ,'') as OFTDocGerente, "
        sSql &= " ISNULL(ofi.OFNDocGerente ,'') as OFNDocGerente,ISNULL(ofi.OFTelefono ,'') as OFTelefono, "
        sSql &= " ISNULL(ofi.OFNombre ,'') as OFNombre,ISNULL(ofi.OFDireccion ,'') as OFDireccion, "

        ' An office id counts only when it is not Nothing, not blank after Trim, and not "0". The
        ' same three-level test is repeated below to decide the Productos column, the join, the
        ' filter and the ordering.
        If (Not isIdOficina Is Nothing) Then
            If (Not isIdOficina.Trim.Equals(String.Empty)) Then
                If (Not isIdOficina.Trim.Equals("0")) Then
                    sSql &= " ofi.Productos, "
                End If
            End If
        End If

        sSql &= " ISNULL((SELECT Descripcion FROM ClaEmpresas WHERE Nivel1 = ofi.Nivel1 AND IdKatios= ofi.IdKatios AND CAST(Nivel2 AS INT)='0' AND CAST(Nivel3 AS INT) ='0' ), '')AS Nivel1, "
        sSql &= " ISNULL((SELECT Descripcion FROM ClaEmpresas WHERE Nivel1 = ofi.Nivel1 AND IdKatios= ofi.IdKatios AND Nivel2=ofi.Nivel2  AND CAST(Nivel3 AS INT) ='0' ),'') AS Nivel2,"
        sSql &= " ISNULL((SELECT Descripcion FROM ClaEmpresas WHERE Nivel1 = ofi.Nivel1 AND IdKatios= ofi.IdKatios AND Nivel2=ofi.Nivel2 AND Nivel3 =ofi.Nivel3 AND CAST(Nivel3 AS INT) <> '0'),'')AS Nivel3"
        sSql &= " FROM Oficinas ofi WITH(NOLOCK) "
        If Not isIdOficina Is Nothing Then
            If Not isIdOficina.Trim.Equals(String.Empty) Then
                If Not isIdOficina.Trim.Equals("0") Then
                    If Not (isTDoc.Trim.Equals(String.Empty) OrElse isNDoc.Trim.Equals(String.Empty)) Then
                        ' A LEFT JOIN keeps offices the user is not linked to. The WHERE clause
                        ' below then keeps the linked offices plus the requested one.
                        sSql &= " LEFT JOIN OficinasXUsuario oxu WITH(NOLOCK) on ofi.IdKatios = oxu.IDKatios AND ofi.OFCodigo = oxu.OFCodigo AND oxu.TDoc = '" & Replace(isTDoc, "'", "''") & "' AND oxu.NDoc = '" & Replace(isNDoc, "'", "''") & "'"
                    End If
                End If
            End If
        End If
        sSql &= " WHERE ofi.idKatios = '" & Replace(idKatios, "'", "''") & "' "
        If (bActivas) Then
            ' A NULL OFEstado is treated as active, the same as '1'.
            sSql &= " AND (ofi.OFEstado = '1'  or ofi.OFEstado is null) "
        End If
        If Not isIdOficina Is Nothing Then
            If Not isIdOficina.Trim.Equals(String.Empty) Then
                If Not isIdOficina.Trim.Equals("0") Then
                    If Not (isTDoc.Trim.Equals(String.Empty) OrElse isNDoc.Trim.Equals(String.Empty)) Then
                        ' Example: the user is linked to offices 10 and 20, and isIdOficina is
                        ' '30'. The rows returned are 10, 20 and 30, because oxu.IDKatios is
                        ' non-null only for linked offices.
                        sSql &= " AND (oxu.IDKatios IS NOT NULL OR ofi.OFCodigo = '" & Replace(isIdOficina, "'", "''") & "') "
                    Else
                        ' Without a complete user document, the result narrows to the single
                        ' requested office.
                        sSql &= " AND ofi.OFCodigo = '" & Replace(isIdOficina, "'", "''") & "' "
                    End If
                End If
            End If
        End If
        If Not isIdOficina Is Nothing Then
            If Not isIdOficina.Trim.Equals(String.Empty) Then
                If Not isIdOficina.Trim.Equals("0") Then
                    ' The CASE expression sorts the requested office first and the rest by name.
                    ' With '30' in the example above, 30 comes first, followed by 10 and 20 in
                    ' name order.
                    sSql &= " ORDER BY CASE WHEN ofi.OFCodigo = '" & Replace(isIdOficina, "'", "''") & "' THEN 1 else 2 END, ofi.OFNombre  "
                Else
                    sSql &= " ORDER BY ofi.OFNombre ASC "
                End If
            Else
                sSql &= " ORDER BY ofi.OFNombre ASC "
            End If
        Else
            sSql &= " ORDER BY ofi.OFNombre ASC "
        End If
        sSql &= " FOR XML AUTO, TYPE "
        xRta = objFachada.sql_SeleccionRegistrosXML(sSql, lNroRegistros, sDescripcionError)
        Return xRta
    End Function

#End Region

#Region "Asignación de lista de Oficinas por Ejecutor Comercial"
    ''' <summary>
    ''' Asigna las oficinas para el ejecutor comercial pasado por parámetro
    ''' </summary>
    Public Function EjecucionComercial(ByVal IdKatios As String, ByVal TDoc As String, ByVal NDoc As String, ByVal codOficina As String, ByVal tipoEjecucion As String, ByVal xParametros As XmlDocument, ByVal sOficinas As String, ByVal iCargo As Integer) As String
        ' GSQL sets this result code after each call; 0 means success, and every branch below
        ' tests it.
        Dim iRetorno As Long
        Dim sDescripcionError As String

        Dim sSQL As String

        Dim xRta As XmlDocument
        xRta = New XmlDocument
        Dim xOficinas As XmlDocument
        xOficinas = New XmlDocument
        Dim objFachada As New GSQL(gsConexion)
        Dim Param As SqlClient.SqlParameter
        Dim sCommand As SqlClient.SqlCommand

        ' If parsing fails, the error is swallowed and xOficinas stays empty. SelectNodes then
        ' finds nothing, so only SP_Comerciales runs and is committed.
        Try
            xOficinas.LoadXml(sOficinas)
        Catch ex As Exception
        End Try
        Dim gVar As Globales = Globales.GetInstance

        'Bandera para que al ingresar oficinas, en el primer insert
        'se borre el contenido de la tabla de oficinas del comercial
        Dim ofBorrarAgregar As Boolean = True

        Param = New SqlClient.SqlParameter

        ' The command returned already carries an open transaction. Both stored procedures run on
        ' this same command, so they commit or roll back together.
        sCommand = objFachada.crearTransaccion(iRetorno, sDescripcionError) ' Iniciamos la transaccion 

        ' When no transaction can be opened, the method returns Nothing without raising an error.
        If sCommand Is Nothing Then
            objFachada.closeConnection()
            Return Nothing
        End If

        Try

        sCommand.CommandType = CommandType.StoredProcedure

        sCommand.CommandText = "SP_Comerciales"

        Param = sCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        Param.Value = IdKatios

        Param = sCommand.Parameters.Add("@TDOC", SqlDbType.VarChar)
        Param.Value = TDoc


        Param = sCommand.Parameters.Add("@NDOC", SqlDbType.VarChar)
        Param.Value = NDoc


        Param = sCommand.Parameters.Add("@CODOFICINA", SqlDbType.VarChar)
        Param.Value = codOficina

        Param = sCommand.Parameters.Add("@TIPOEJECUCION", SqlDbType.VarChar)
        Param.Value = tipoEjecucion

        Param = sCommand.Parameters.Add("@ESTADO", SqlDbType.Bit)
        ' xParametros must contain /RESPUESTA/ESTADO and /RESPUESTA/PCOMISION. A missing node
        ' makes InnerText throw, and the outer Catch then rolls back and rethrows. Empty text
        ' sends 0; "1" or "True" converts to True through CBool.
        If Not String.IsNullOrEmpty(xParametros.SelectSingleNode("/RESPUESTA/ESTADO").InnerText) Then
            Param.Value = CBool(xParametros.SelectSingleNode("/RESPUESTA/ESTADO").InnerText)
        Else
            Param.Value = 0
        End If

        Param = sCommand.Parameters.Add("@CARGO", SqlDbType.VarChar)
        Param.Value = iCargo

        Param = sCommand.Parameters.Add("@PCOMISION", SqlDbType.Decimal)
        ' CDec parses the text using the current culture's decimal separator.
        If Not String.IsNullOrEmpty(xParametros.SelectSingleNode("/RESPUESTA/PCOMISION").InnerText) Then
            Param.Value = CDec(xParametros.SelectSingleNode("/RESPUESTA/PCOMISION").InnerText)
        Else
            Param.Value = 0
        End If

        'Ejecutamos query
        sSQL = objFachada.sql_EjecutarProcedimientoXTransaccion(sCommand, iRetorno, sDescripcionError)

        ' Offices are processed only after SP_Comerciales has succeeded; otherwise the transaction
        ' is rolled back at once.
        If (iRetorno = 0) Then
            Dim parent As Xml.XmlNodeList
            Dim oOficina As Object
            ' The expected shape is PERFIL/OFICINAS/OPCION elements with OFCodigo and Principal
            ' attributes. The attributes are read late-bound, so an OPCION without either
            ' attribute throws and ends in the outer Catch.
            parent = xOficinas.SelectNodes("/PERFIL/OFICINAS/OPCION")
            If Not parent Is Nothing Then
                For Each oOficina In parent
                    Dim ofCodigo As String = String.Empty
                    Dim ofPrincipal As String = String.Empty

                    ofCodigo = oOficina.Attributes("OFCodigo").value
                    ofPrincipal = oOficina.Attributes("Principal").value

                    ' Entries with an empty code or an empty principal value are skipped. They do
                    ' not consume the delete flag, so the first entry actually sent carries
                    ' @DELETE = True.
                    If ofCodigo = String.Empty OrElse ofPrincipal = String.Empty Then
                        Continue For
                    End If

                    sCommand.CommandType = CommandType.StoredProcedure
                    ' The parameters are cleared because the command is reused. Otherwise the
                    ' SP_Comerciales parameters, and those of the previous office, would still be
                    ' attached.
                    sCommand.Parameters.Clear()
                    sCommand.CommandText = "SP_ADDOficinaComercial"

                    Param = sCommand.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
                    Param.Value = IdKatios
                    ' The office code is bound as Decimal, so OFCodigo must hold numeric text.
                    Param = sCommand.Parameters.Add("@OFCodigo", SqlDbType.Decimal)
                    Param.Value = ofCodigo
                    Param = sCommand.Parameters.Add("@TDoc", SqlDbType.VarChar)
                    Param.Value = TDoc
                    Param = sCommand.Parameters.Add("@NDoc", SqlDbType.VarChar)
                    Param.Value = NDoc
                    Param = sCommand.Parameters.Add("@OFPrincipal", SqlDbType.VarChar)
                    Param.Value = ofPrincipal
                    Param = sCommand.Parameters.Add("@DELETE", SqlDbType.Bit)
                    Param.Value = ofBorrarAgregar

                    'Ejecutamos query
                    sSQL = objFachada.sql_EjecutarProcedimientoXTransaccion(sCommand, iRetorno, sDescripcionError)

                    ' One failing office rolls back everything in the transaction, including the
                    ' SP_Comerciales call. The caller then receives the text "False", produced by
                    ' implicit conversion to the String return type.
                    If (iRetorno <> 0) Then
                        sCommand.Transaction.Rollback()
                        objFachada.closeConnection()
                        xRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iRetorno & sDescripcionError & "</DESCRIPCION></RESPUESTA>")
                        Return False
                    End If

                    ofBorrarAgregar = False
                Next oOficina
            End If
            ' This test is also true when the office list is empty or every entry was skipped; in
            ' that case only the SP_Comerciales change is committed.
            If (iRetorno = 0) Then
                sCommand.Transaction.Commit()
                objFachada.closeConnection()
                xRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                sCommand.Transaction.Rollback()
                objFachada.closeConnection()
                xRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iRetorno & sDescripcionError & "</DESCRIPCION></RESPUESTA>")
                Return False
            End If
        Else
            sCommand.Transaction.Rollback()
            objFachada.closeConnection()
            xRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & iRetorno & sDescripcionError & "</DESCRIPCION></RESPUESTA>")
            Return False
        End If

        Catch ex As Exception
            ' The rollback has its own guard so that a failure while rolling back cannot replace
            ' the original exception, which Throw then rethrows with its stack intact.
            Try
                sCommand.Transaction.Rollback()
            Catch
            End Try
            objFachada.closeConnection()
            Throw
        End Try

        ' On success, the caller receives whatever text the last
        ' sql_EjecutarProcedimientoXTransaccion call returned.
        Return sSQL

    End Function
#End Region

#Region "Ejecutores Comerciales"
    Public Function Comerciales_lista(Optional ByVal Busqueda As String = "", Optional ByVal isIdOficina As String = "", Optional ByVal bImportaEstado As Boolean = True) As XmlDocument
        Dim iRetorno As Long
        Dim sDescripcionError As String
        Dim sSQL As String
        Dim xRta As XmlDocument
        Dim objFachada As New GSQL(gsConexion)
        xRta = New XmlDocument

        Dim gVar As Globales = Globales.GetInstance

        ' A Nothing office id, or "0" (spaces allowed), becomes an empty string, which is sent to
        ' SP_ComercialesLista as its third argument.
        If Not (Not isIdOficina Is Nothing AndAlso Not isIdOficina.Trim.Equals("0")) Then
            isIdOficina = String.Empty
        End If

        ' The procedure name is followed directly by three quoted arguments in positional order:
        ' the trimmed Idkatios, the search text and the office id.
        sSQL = "SP_ComercialesLista'" & Replace(Trim(Idkatios), "'", "''") & "','" & Replace(Busqueda, "'", "''") & "','" & Replace(isIdOficina, "'", "''") & "' "

        xRta = objFachada.sql_SeleccionRegistrosXMLExplicit(sSQL, iRetorno, sDescripcionError)
        If (iRetorno = 0) Then
            If bImportaEstado Then
                Dim xrtaAux As New XmlDocument
                Dim node As XmlNode
                Dim sRtaXml As String = "<RESPUESTA>"
                ' Only Comerciales elements whose estado attribute is '1' are copied under a new
                ' RESPUESTA root. Example: for three rows with estado 1, 0 and 1, the result holds
                ' two.
                For Each node In xRta.SelectNodes("/RESPUESTA/Comerciales[@estado='1']")
                    sRtaXml = sRtaXml & node.OuterXml
                Next
                sRtaXml = sRtaXml & "</RESPUESTA>"
                xrtaAux.LoadXml(sRtaXml)
                Return xrtaAux
            Else
                Return xRta
            End If
        End If
        ' The code and the description are joined with no separator. For example, 5 and "timeout"
        ' give "5timeout".
        xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & iRetorno & sDescripcionError & "</DESCRIPCION></RESPUESTA>")
        Return xRta
    End Function

#End Region

#Region "Usuarios Sistema "

    Public Function getUsuariosSistemasxOf(ByVal ofCodigo As String, ByVal sCargo As String) As Xml.XmlDocument
        Dim xRta As Xml.XmlDocument
        Dim lNroRegistros As Int64
        Dim sDescripcionError As String
        Dim sSql As String
        Dim gVar As Globales = Globales.GetInstance
        Dim sCadenaConexion As String
        Dim objFachada As GSQL
        Dim sSqlGeneral As Object

        Try

            sCadenaConexion = getEmpresaBDat()
            objFachada = New GSQL(sCadenaConexion)
            xRta = New Xml.XmlDocument
            ' The first query matches users by the office stored in UsuariosSistema itself, and
            ' only users whose Estado is 1.
            sSqlGeneral = "select p.Email, p.Celular, p.NDoc  from UsuariosSistema usu inner join Personas p on p.NDoc = usu.NDoc and p.TDoc = usu.TDoc  "
            sSqlGeneral &= " where Cargo ='" & Replace(sCargo, "'", "''") & "' AND oficina ='" & Replace(ofCodigo, "'", "''") & "' AND P.IdKatios='" & Replace(gsIdKatios, "'", "''") & "' AND usu.Estado =1  for xml raw, type "
            xRta = objFachada.sql_SeleccionRegistrosXML(sSqlGeneral, lNroRegistros, sDescripcionError)

            ' When this count comes back as exactly 1, the query is run again through
            ' OficinasXUsuario. That second query matches users by their assigned offices and
            ' replaces the first result.
            If lNroRegistros = 1 Then

                sSqlGeneral = "select p.Email, p.Celular, p.NDoc  from UsuariosSistema usu inner join Personas p on p.NDoc = usu.NDoc and p.TDoc = usu.TDoc   "
                sSqlGeneral &= " inner join OficinasXUsuario oxu on oxu.NDoc = p.NDoc and p.TDoc= oxu.TDoc and oxu.IDKatios = p.IdKatios  "
                sSqlGeneral &= " where Cargo ='" & Replace(sCargo, "'", "''") & "' AND oxu.OFCodigo ='" & Replace(ofCodigo, "'", "''") & "' AND P.IdKatios='" & Replace(gsIdKatios, "'", "''") & "'  AND usu.Estado =1  for xml raw, type  "
                xRta = New Xml.XmlDocument
                xRta = objFachada.sql_SeleccionRegistrosXML(sSqlGeneral, lNroRegistros, sDescripcionError)
            End If
            ' The XML is returned only when the count is 0; any other value, whether from the
            ' first query or the second, produces error 10003 with the GSQL description.
            If lNroRegistros = 0 Then
                Return xRta
            Else
                Return gVar.ArmarRtaError("10003", sDescripcionError)
            End If

        Catch ex As Exception
            ' Exceptions raised here are turned into error 10003 carrying the exception message
            ' instead of being thrown to the caller.
            Return gVar.ArmarRtaError("10003", ex.Message)

        End Try


    End Function

    Public Function usuariosSistema_getUsuario(ByVal tdoc As String, ByVal ndoc As String) As XmlDocument

        Dim codigo As Long
        Dim xRta As New XmlDocument
        Dim xReturn As New XmlDocument
        Dim objFachada As New GSQL(gsConexion)
        Dim param As New SqlClient.SqlParameter
        Dim gVar As Globales = Globales.GetInstance
        Dim sDescripcionError As String
        Dim sCommand As SqlClient.SqlCommand

        ' A plain command without a transaction is enough here, because this method only reads the
        ' user.
        sCommand = objFachada.crearComando(codigo, sDescripcionError)
        If sCommand Is Nothing Then
            objFachada.closeConnection()
            Return Nothing
        End If

        sCommand.CommandType = CommandType.StoredProcedure
        sCommand.CommandText = "SP_GetUsuarioSistema"

        param = sCommand.Parameters.Add("@IdKatios ", SqlDbType.VarChar)
        param.Value = gsIdKatios

        param = sCommand.Parameters.Add("@TDOC ", SqlDbType.VarChar)
        param.Value = tdoc

        param = sCommand.Parameters.Add("@Ndoc ", SqlDbType.VarChar)
        param.Value = ndoc

        xReturn = New XmlDocument
        xReturn = objFachada.sql_SeleccionRegistrosXMLExplicit(sCommand, codigo, sDescripcionError, False)

        ' The connection is closed on both paths, and any error raised while closing is ignored so
        ' the result can still be returned.
        If (codigo = 0) Then
            Try
                objFachada.closeConnection()
                objFachada = Nothing
            Catch ex As Exception

            End Try
            Return xReturn
        Else

            Try
                objFachada.closeConnection()
                objFachada = Nothing
            Catch ex As Exception

            End Try

            ' The error document uses code 10003 and joins the GSQL code to the description text.
            xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & codigo & sDescripcionError & "</DESCRIPCION></RESPUESTA>")
            Return xRta
        End If

    End Function


    ''' <summary>
    ''' Listado de los usuarios que pueden ingresar al sistema 
    ''' </summary>
    Public Function usuariosSistema_lista(Optional ByVal Busqueda As String = "") As XmlDocument
        Dim iRetorno As Long
        Dim sDescripcionError As String
        Dim sSQL As String
        Dim xRta As XmlDocument
        Dim sFltrProcesos As String
        Dim objFachada As New GSQL(gsConexion)
        Dim objFachada2 As New GSQL(gsConexion)
        xRta = New XmlDocument
        Dim gVar As Globales = Globales.GetInstance
        sFltrProcesos = String.Empty

        ' This uses the same positional call pattern as SP_ComercialesLista, with the trimmed
        ' Idkatios and the search text as the two arguments.
        sSQL = "SP_GetUsuariosSistema'" & Replace(Trim(Idkatios), "'", "''") & "','" & Replace(Busqueda, "'", "''") & "'"
        xRta = objFachada.sql_SeleccionRegistrosXMLExplicit(sSQL, iRetorno, sDescripcionError)
        If iRetorno = 0 Then
            Return xRta
        Else
            xRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & iRetorno & sDescripcionError & "</DESCRIPCION></RESPUESTA>")
            Return xRta
        End If

    End Function

    Public Function CRUDUsuariosSistema(ByVal usuSistema As PrisaDex.VbusuariosSistema, ByVal tipoOperacion As String) As Boolean
        '----------------------------------------------------------------
        ' CRUD para USUARIOS SISTEMA
        ' se Crea o Modifica Usuarios Sistema
        ' Se puede modificar el perfil del usuario del sistema y se modifican los procesos asociados 
        '----------------------------------------------------------------
        Dim lRetorno As Boolean
        Dim lErrorBD As Long
        Dim oGsql As New GSQL(gsConexion)
        Dim sSQL As String = ""
        Dim sSQL1, sSQL2 As String

        ' tipoOperacion is compared with a number through implicit conversion: "1" inserts and "2"
        ' updates. Any other value leaves lRetorno at its default of False and touches no data.
        If tipoOperacion = 1 Then       ' Altas 
            sSQL1 = " insert into UsuariosSistema(idKatios, TDoc, NDoc, NomPerfil, Procesos)"
            sSQL1 = sSQL1 & "values('" & Replace(usuSistema.idKatios, "'", "''") & "', '" & Replace(usuSistema.TDoc, "'", "''") & "', '" & Replace(usuSistema.NDoc, "'", "''") & "', '" & Replace(usuSistema.NomPerfil, "'", "''") & "', '" & Replace(usuSistema.Procesos, "'", "''") & "')"
            ' The Boolean from SQL_EjecutaSentencia is the method's result; the error code and
            ' message GSQL fills are not examined.
            lRetorno = oGsql.SQL_EjecutaSentencia(sSQL1, lErrorBD, sSQL)
        ElseIf tipoOperacion = 2 Then  'Edicion 
            ' An update rewrites only NomPerfil and Procesos for the row matched by idKatios, TDoc
            ' and NDoc. The string concatenation adds no space before "where", so the clause
            ' follows straight after the closing quote.
            sSQL2 = "update UsuariosSistema set NomPerfil = '" & Replace(usuSistema.NomPerfil, "'", "''") & "', Procesos = '" & Replace(usuSistema.Procesos, "'", "''") & "'"
            sSQL2 = sSQL2 & "where idKatios = '" & Replace(usuSistema.idKatios, "'", "''") & "' and TDoc = '" & Replace(usuSistema.TDoc, "'", "''") & "' and NDoc = '" & Replace(usuSistema.NDoc, "'", "''") & "'"
            lRetorno = oGsql.SQL_EjecutaSentencia(sSQL2, lErrorBD, sSQL)
        Else
        End If

        Return lRetorno
    End Function

#End Region


End Class
