' Wraps a set of stored procedures and one parameterized UPDATE in FRNKatios methods that take
' plain strings, build a SqlCommand through a GSQL instance and return an XmlDocument. Option
' reads and inserts go through crearComando and sql_SeleccionRegistrosXMLExplicit. Changes to
' tables, columns, records, accounts and movement lines go through crearTransaccion and
' sql_EjecutarProcedimientoXTransaccion, followed by an explicit Commit or Rollback. Most methods
' scope the call with the instance's Idkatios and the shared gsConexion, while the two non-company
' option methods read the SQLSTR app setting and send no company id. Each method returns Nothing
' when no command could be created, and otherwise either a RESPUESTA envelope or raw query XML, so
' callers must handle all three shapes.
Imports PrisaDex.PrisaDex
Imports ElraZo.ElraZo
Imports RenveRex.DAteMethods
Imports System.Xml
Imports System.Xml.XPath
Imports System.Configuration
Imports System.Data.SqlClient
Partial Public Class FRNKatios

    ''' <summary>
    ''' Inserts an option row through SP_SECOpcionesADD with no company id, using the connection
    ''' string from the SQLSTR app setting instead of gsConexion. The procedure's reply is read as
    ''' XML and, on success, nested under an ERROR 0 header. sTipo is sent here but has no
    ''' counterpart in modificarSECOpciones.
    ''' </summary>
    Public Function adicionarSECOpciones(ByVal sIDElemento As String, _
                                          ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String,
                                          ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, _
                                          ByVal sCat5 As String, ByVal sTipo As String, ByVal sEsForma As String, ByVal sLlave As String) As XmlDocument
        Dim XMLResp As New XmlDocument
        Dim lError As Long
        Dim sError As String
        Dim Comando As SqlClient.SqlCommand
        ' Reads SQLSTR on every call; if the key is absent AppSettings yields Nothing, and
        ' ToString then throws before any connection work starts.
        Dim sConexBD As String = ConfigurationManager.AppSettings("SQLSTR").ToString
        Dim GestorBD As New GSQL(sConexBD)
        Dim objParam As New SqlClient.SqlParameter
        ' crearComando reports problems through the ByRef lError and sError, but only a Nothing
        ' command is checked here, and the caller then receives Nothing instead of an XML
        ' envelope.
        Comando = GestorBD.crearComando(lError, sError)
        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_SECOpcionesADD"
        ' A stored-procedure call binds parameters by name, so each name must match the
        ' procedure's declared parameter; the order in which they are added does not matter.
        objParam = Comando.Parameters.Add("@IdElemento", SqlDbType.Char) : objParam.Value = sIDElemento
        objParam = Comando.Parameters.Add("@Descripcion", SqlDbType.Char) : objParam.Value = sDescripcion
        objParam = Comando.Parameters.Add("@Valor", SqlDbType.Char) : objParam.Value = sValor
        objParam = Comando.Parameters.Add("@Cat1", SqlDbType.Char) : objParam.Value = sCat1
        objParam = Comando.Parameters.Add("@Cat2", SqlDbType.Char) : objParam.Value = sCat2
        objParam = Comando.Parameters.Add("@Cat3", SqlDbType.Char) : objParam.Value = sCat3
        objParam = Comando.Parameters.Add("@Cat4", SqlDbType.Char) : objParam.Value = sCat4
        objParam = Comando.Parameters.Add("@Cat5", SqlDbType.Char) : objParam.Value = sCat5
        objParam = Comando.Parameters.Add("@Tipo", SqlDbType.Char) : objParam.Value = sTipo
        objParam = Comando.Parameters.Add("@EsForma", SqlDbType.VarChar) : objParam.Value = sEsForma
        objParam = Comando.Parameters.Add("@Llave", SqlDbType.VarChar) : objParam.Value = sLlave

        ' The final False argument is passed straight to GSQL. The returned document becomes the
        ' response container, and the Else branch reads its DocumentElement, so this call must
        ' yield a document with a root element.
        XMLResp = GestorBD.sql_SeleccionRegistrosXMLExplicit(Comando, lError, sError, False)
        If lError <> 0 Then
            ' Any nonzero lError replaces the whole document with the fixed code 10 message; the
            ' detail held in sError is not included in the reply.
            XMLResp.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        Else
            ' On success the procedure's root element is copied into a new envelope. For example,
            ' a result <ROOT><R/></ROOT> becomes
            ' <RESPUESTA><ERROR>0</ERROR><ROOT><R/></ROOT></RESPUESTA>, so callers find ERROR
            ' before the data.
            XMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + XMLResp.DocumentElement.OuterXml + "</RESPUESTA>")
        End If
        Return XMLResp
    End Function

    Public Function adicionarSECOpcionesEmpresa(ByVal sIDElemento As String, _
                                          ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String,
                                          ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, _
                                          ByVal sCat5 As String, ByVal sTipo As String, ByVal sEsForma As String, ByVal sLlave As String) As XmlDocument
        Dim XMLResp As New XmlDocument
        Dim lError As Long
        Dim sError As String
        Dim Comando As SqlClient.SqlCommand

        ' gsConexion is shared class state rather than a per-call setting, so every company-scoped
        ' method in this class opens its connection with the same string.
        Dim GestorBD As New GSQL(gsConexion)
        Dim objParam As New SqlClient.SqlParameter
        Comando = GestorBD.crearComando(lError, sError)
        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_SECOpcionesADDEmp"
        ' @IdKatios is added first, but because binding is by name only the name has to match
        ' SP_SECOpcionesADDEmp.
        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.Char) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@IdElemento", SqlDbType.Char) : objParam.Value = sIDElemento
        objParam = Comando.Parameters.Add("@Descripcion", SqlDbType.Char) : objParam.Value = sDescripcion
        objParam = Comando.Parameters.Add("@Valor", SqlDbType.Char) : objParam.Value = sValor
        objParam = Comando.Parameters.Add("@Cat1", SqlDbType.Char) : objParam.Value = sCat1
        objParam = Comando.Parameters.Add("@Cat2", SqlDbType.Char) : objParam.Value = sCat2
        objParam = Comando.Parameters.Add("@Cat3", SqlDbType.Char) : objParam.Value = sCat3
        objParam = Comando.Parameters.Add("@Cat4", SqlDbType.Char) : objParam.Value = sCat4
        objParam = Comando.Parameters.Add("@Cat5", SqlDbType.Char) : objParam.Value = sCat5
        objParam = Comando.Parameters.Add("@Tipo", SqlDbType.Char) : objParam.Value = sTipo
        objParam = Comando.Parameters.Add("@EsForma", SqlDbType.VarChar) : objParam.Value = sEsForma
        objParam = Comando.Parameters.Add("@Llave", SqlDbType.VarChar) : objParam.Value = sLlave

        XMLResp = GestorBD.sql_SeleccionRegistrosXMLExplicit(Comando, lError, sError, False)
        If lError <> 0 Then
            XMLResp.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        Else
            XMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + XMLResp.DocumentElement.OuterXml + "</RESPUESTA>")
        End If
        Return XMLResp
    End Function

    Public Function modificarSECOpciones(ByVal sIDElemento As String, _
                                          ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String,
                                          ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, _
                                          ByVal sCat5 As String, ByVal sEsForma As String, ByVal sLlave As String) As XmlDocument
        Dim XMLResp As New XmlDocument
        Dim lError As Long
        Dim sError As String
        Dim Comando As SqlClient.SqlCommand
        ' Like the add variant, this reads SQLSTR rather than gsConexion, so the two non-company
        ' option methods may reach a different database than the rest of the class.
        Dim sConexBD As String = ConfigurationManager.AppSettings("SQLSTR").ToString
        Dim GestorBD As New GSQL(sConexBD)
        Dim objParam As New SqlClient.SqlParameter
        Comando = GestorBD.crearComando(lError, sError)
        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_SECOpcionesMOD"
        objParam = Comando.Parameters.Add("@IdElemento", SqlDbType.Char) : objParam.Value = sIDElemento
        objParam = Comando.Parameters.Add("@Descripcion", SqlDbType.Char) : objParam.Value = sDescripcion
        objParam = Comando.Parameters.Add("@Valor", SqlDbType.Char) : objParam.Value = sValor
        objParam = Comando.Parameters.Add("@Cat1", SqlDbType.Char) : objParam.Value = sCat1
        objParam = Comando.Parameters.Add("@Cat2", SqlDbType.Char) : objParam.Value = sCat2
        objParam = Comando.Parameters.Add("@Cat3", SqlDbType.Char) : objParam.Value = sCat3
        objParam = Comando.Parameters.Add("@Cat4", SqlDbType.Char) : objParam.Value = sCat4
        objParam = Comando.Parameters.Add("@Cat5", SqlDbType.Char) : objParam.Value = sCat5
        objParam = Comando.Parameters.Add("@EsForma", SqlDbType.VarChar) : objParam.Value = sEsForma
        objParam = Comando.Parameters.Add("@Llave", SqlDbType.VarChar) : objParam.Value = sLlave

        XMLResp = GestorBD.sql_SeleccionRegistrosXMLExplicit(Comando, lError, sError, False)
        If lError <> 0 Then
            XMLResp.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        Else
            XMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + XMLResp.DocumentElement.OuterXml + "</RESPUESTA>")
        End If
        Return XMLResp
    End Function

    Public Function modificarSECOpcionesEmpresa(ByVal sIDElemento As String, _
                                          ByVal sDescripcion As String, ByVal sValor As String, ByVal sCat1 As String,
                                          ByVal sCat2 As String, ByVal sCat3 As String, ByVal sCat4 As String, _
                                          ByVal sCat5 As String, ByVal sEsForma As String, ByVal sLlave As String) As XmlDocument
        Dim XMLResp As New XmlDocument
        Dim GestorBD As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim Comando As SqlClient.SqlCommand
        Dim objParam As New SqlClient.SqlParameter
        Comando = GestorBD.crearComando(lError, sError)
        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_SECOpcionesMODEmp"
        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.Char) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@IdElemento", SqlDbType.Char) : objParam.Value = sIDElemento
        objParam = Comando.Parameters.Add("@Descripcion", SqlDbType.Char) : objParam.Value = sDescripcion
        objParam = Comando.Parameters.Add("@Valor", SqlDbType.Char) : objParam.Value = sValor
        objParam = Comando.Parameters.Add("@Cat1", SqlDbType.Char) : objParam.Value = sCat1
        objParam = Comando.Parameters.Add("@Cat2", SqlDbType.Char) : objParam.Value = sCat2
        objParam = Comando.Parameters.Add("@Cat3", SqlDbType.Char) : objParam.Value = sCat3
        objParam = Comando.Parameters.Add("@Cat4", SqlDbType.Char) : objParam.Value = sCat4
        objParam = Comando.Parameters.Add("@Cat5", SqlDbType.Char) : objParam.Value = sCat5
        objParam = Comando.Parameters.Add("@EsForma", SqlDbType.VarChar) : objParam.Value = sEsForma
        objParam = Comando.Parameters.Add("@Llave", SqlDbType.VarChar) : objParam.Value = sLlave

        XMLResp = GestorBD.sql_SeleccionRegistrosXMLExplicit(Comando, lError, sError, False)
        If lError <> 0 Then
            XMLResp.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        Else
            XMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR>" + XMLResp.DocumentElement.OuterXml + "</RESPUESTA>")
        End If
        Return XMLResp
    End Function
    ''' <summary>
    ''' Lists the tables of one group through SP_GetTablasGrupo. On success the document from
    ''' sql_SeleccionRegistrosXMLExplicit is returned as is, without the RESPUESTA wrapper used by
    ''' the option methods. A caller therefore detects failure by a RESPUESTA root holding ERROR 10,
    ''' or by Nothing.
    ''' </summary>
    Public Function getTablasGrupo(ByVal isCodGrupo As String) As XmlDocument
        Dim XMLResp As XmlDocument = New XmlDocument()
        Dim GestorBD As GSQL = New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim Comando As System.Data.SqlClient.SqlCommand
        Dim objParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter 'class SqlParameter class to pass parameter 
        Comando = GestorBD.crearComando(lError, sError)

        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If

        '----------------------------------------------------------------
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_GetTablasGrupo"

        ' Here the company id goes as VarChar, whereas the option methods send it as Char.
        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@CodGrupo", SqlDbType.VarChar) : objParam.Value = isCodGrupo

        ' XMLResp is replaced by the document GSQL builds. On error, LoadXml overwrites its whole
        ' content with the ERROR 10 message, so no partial rows remain in the reply.
        XMLResp = GestorBD.sql_SeleccionRegistrosXMLExplicit(Comando, lError, sError, False)
        If lError <> 0 Then
            XMLResp.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If
        Return XMLResp
    End Function
    ''' <summary>
    ''' Sends old and new column names, a type code, an order and isTipo to
    ''' SP_ADDMODELIColumnasTabla inside a transaction, then commits or rolls back depending on
    ''' lError. It returns a bare ERROR 0 envelope or an ERROR 10004 envelope that carries the
    ''' failure detail.
    ''' </summary>
    Public Function addModEliColumnasTabla(ByVal isNombreTabla As String, ByVal isNombreColumnaAnt As String, ByVal isNombreColumnaNew As String, ByVal isCodTipoDato As String, ByVal isOrden As String, ByVal isTipo As String) As XmlDocument
        Dim XMLResp As XmlDocument = New XmlDocument()
        Dim GestorBD As GSQL = New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim bok As Boolean
        Dim Comando As System.Data.SqlClient.SqlCommand
        Dim objParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter 'class SqlParameter class to pass parameter 
        ' crearTransaccion hands back a command already tied to a transaction, which is why
        ' Comando.Transaction can be committed or rolled back below without being set here.
        Comando = GestorBD.crearTransaccion(lError, sError)

        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        '----------------------------------------------------------------
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_ADDMODELIColumnasTabla"

        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@NombreTabla", SqlDbType.VarChar) : objParam.Value = isNombreTabla
        objParam = Comando.Parameters.Add("@NombreColumnaAnt", SqlDbType.VarChar) : objParam.Value = isNombreColumnaAnt
        objParam = Comando.Parameters.Add("@NombreColumnaNew", SqlDbType.VarChar) : objParam.Value = isNombreColumnaNew
        objParam = Comando.Parameters.Add("@CodTipoDato", SqlDbType.VarChar) : objParam.Value = isCodTipoDato
        objParam = Comando.Parameters.Add("@Orden", SqlDbType.VarChar) : objParam.Value = isOrden
        objParam = Comando.Parameters.Add("@Tipo", SqlDbType.VarChar) : objParam.Value = isTipo
        '----------------------------------------------------------------------------------------------------
        bok = GestorBD.sql_EjecutarProcedimientoXTransaccion(Comando, lError, sError)
        ' Success is judged by lError alone; the Boolean bok returned by the execute call does not
        ' affect which branch runs.
        If lError = 0 Then
            ' Commit runs before closeConnection because a transaction cannot be completed once
            ' its connection is closed, and closing with it still open would discard the changes.
            Comando.Transaction.Commit()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            ' Rollback discards whatever the procedure did before it failed, and the connection is
            ' then closed in this branch too.
            Comando.Transaction.Rollback()
            GestorBD.closeConnection()
            ' The description is lError and sError joined without a separator; for example, code
            ' 12 and text fallo give 12fallo. SecurityElement.Escape turns <, >, &, quotes and
            ' apostrophes into entities so the message cannot break the LoadXml call.
            XMLResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return XMLResp
    End Function

    ''' <summary>
    ''' Same transactional pattern as addModEliColumnasTabla, applied to a table. Old and new table
    ''' names, a description and a group code go to SP_ADDMODELITabla together with isTipo and the
    ''' company id.
    ''' </summary>
    Public Function addModEliTabla(ByVal isNombreTablaAnt As String, ByVal isNombreTablaNew As String, ByVal isDescripcionTabla As String, ByVal isCodGrupo As String, ByVal isTipo As String) As XmlDocument
        Dim XMLResp As XmlDocument = New XmlDocument()
        Dim GestorBD As GSQL = New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim bok As Boolean
        Dim Comando As System.Data.SqlClient.SqlCommand
        Dim objParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter 'class SqlParameter class to pass parameter 
        Comando = GestorBD.crearTransaccion(lError, sError)

        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        '----------------------------------------------------------------
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_ADDMODELITabla"

        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@NombreTablaAnt", SqlDbType.VarChar) : objParam.Value = isNombreTablaAnt
        objParam = Comando.Parameters.Add("@NombreTablaNew", SqlDbType.VarChar) : objParam.Value = isNombreTablaNew
        objParam = Comando.Parameters.Add("@DescripcionTabla", SqlDbType.VarChar) : objParam.Value = isDescripcionTabla
        objParam = Comando.Parameters.Add("@CodGrupo", SqlDbType.VarChar) : objParam.Value = isCodGrupo
        objParam = Comando.Parameters.Add("@Tipo", SqlDbType.VarChar) : objParam.Value = isTipo
        '----------------------------------------------------------------------------------------------------
        bok = GestorBD.sql_EjecutarProcedimientoXTransaccion(Comando, lError, sError)
        If lError = 0 Then
            Comando.Transaction.Commit()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            Comando.Transaction.Rollback()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return XMLResp
    End Function


    ''' <summary>
    ''' Reads the accounts tied to a document type and number for the current company through
    ''' SP_GetCuentasFondeador. Like getTablasGrupo, it returns a successful result unwrapped and
    ''' turns a failure into the fixed ERROR 10 envelope.
    ''' </summary>
    Public Function getCuentasFondeador(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isTipo As String) As XmlDocument
        Dim XMLResp As XmlDocument = New XmlDocument()
        Dim GestorBD As GSQL = New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim Comando As System.Data.SqlClient.SqlCommand
        Dim objParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter 'class SqlParameter class to pass parameter 
        Comando = GestorBD.crearComando(lError, sError)

        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If

        '----------------------------------------------------------------
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_GetCuentasFondeador"

        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@TDoc", SqlDbType.VarChar) : objParam.Value = isTDoc
        objParam = Comando.Parameters.Add("@NDoc", SqlDbType.VarChar) : objParam.Value = isNDoc
        objParam = Comando.Parameters.Add("@Tipo", SqlDbType.VarChar) : objParam.Value = isTipo
        XMLResp = GestorBD.sql_SeleccionRegistrosXMLExplicit(Comando, lError, sError, False)
        If lError <> 0 Then
            XMLResp.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If
        Return XMLResp
    End Function
    ''' <summary>
    ''' Transactional write to SP_ADDMODELICtaxFon that links an account id to a document. It
    ''' carries two selectors, isTipo and isTipoCrud, both passed through untouched for the
    ''' procedure to interpret.
    ''' </summary>
    Public Function addModEliCuentasFondeador(ByVal isTDoc As String, ByVal isNDoc As String, ByVal isIdCuenta As String, ByVal isTipo As String, ByVal isTipoCrud As String) As XmlDocument
        Dim XMLResp As XmlDocument = New XmlDocument()
        Dim GestorBD As GSQL = New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim bok As Boolean
        Dim Comando As System.Data.SqlClient.SqlCommand
        Dim objParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter 'class SqlParameter class to pass parameter 
        Comando = GestorBD.crearTransaccion(lError, sError)

        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        '----------------------------------------------------------------
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_ADDMODELICtaxFon"

        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@TDoc", SqlDbType.VarChar) : objParam.Value = isTDoc
        objParam = Comando.Parameters.Add("@NDoc", SqlDbType.VarChar) : objParam.Value = isNDoc
        objParam = Comando.Parameters.Add("@IdCuenta", SqlDbType.VarChar) : objParam.Value = isIdCuenta
        objParam = Comando.Parameters.Add("@Tipo", SqlDbType.VarChar) : objParam.Value = isTipo
        objParam = Comando.Parameters.Add("@TipoCrud", SqlDbType.VarChar) : objParam.Value = isTipoCrud
        '----------------------------------------------------------------------------------------------------
        bok = GestorBD.sql_EjecutarProcedimientoXTransaccion(Comando, lError, sError)
        If lError = 0 Then
            Comando.Transaction.Commit()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            Comando.Transaction.Rollback()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return XMLResp
    End Function
    ''' <summary>
    ''' Changes CodigoPag on CuentasMovLinea rows with a text UPDATE instead of a procedure,
    ''' locating rows by matching every identifying column value the caller supplies. When sTipo is
    ''' TERPAG it also rewrites the third-party document. Because every condition is an equality,
    ''' one call can update zero rows or several identical ones.
    ''' </summary>
    Public Function ModPagCuentasMovLinea(ByVal sValorMov As String, ByVal sValor As String, ByVal sNumero As String, ByVal sFecha As String, ByVal sTDocNdoc As String, ByVal sCodigoPag As String, ByVal sDescripcion As String, ByVal sReferencia As String, ByVal sValorTercero As String, ByVal sTipo As String) As XmlDocument
        Dim XMLResp As XmlDocument = New XmlDocument()
        Dim GestorBD As GSQL = New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim bok As Boolean
        Dim Comando As System.Data.SqlClient.SqlCommand
        Dim objParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter 'class SqlParameter class to pass parameter 
        ' The UPDATE runs inside this transaction, so it takes effect only after the Commit below
        ' and is undone by the Rollback on error.
        Comando = GestorBD.crearTransaccion(lError, sError)

        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        '----------------------------------------------------------------
        Comando.CommandType = CommandType.Text

        ' sTipo must not be Nothing, since Trim is called on it. The comparison ignores case and
        ' surrounding spaces, so " terpag " also selects the third-party branch.
        If sTipo.Trim.ToUpper.Equals("TERPAG") Then
            ' This branch wraps the nullable columns in ISNULL. A row whose TDocTercero or
            ' NDocTercero is NULL makes the joined text NULL and so matches @TDocNdoc = '', and a
            ' row with NULL CodigoPag matches @CodigoPag = '-1'.
            Comando.CommandText = "UPDATE CuentasMovLinea SET CodigoPag = @Valor, TDocTercero= @TDocTercero, NDocTercero = @NDocTercero WHERE IdKatios = @IdKatios AND Numero = @Numero AND CONVERT(VARCHAR(10),Fecha,111) = @Fecha AND ISNULL(TDocTercero + '-' + NDocTercero,'') = @TDocNdoc AND Descripcion = @Descripcion AND Referencia = @Referencia AND ISNULL(CodigoPag,'-1') = @CodigoPag AND ISNULL(CAST(Valor AS Decimal(18,0)),0) = @ValorMov "
            ' sValorTercero must contain a hyphen. For A-123, A becomes @TDocTercero and 123
            ' becomes @NDocTercero. Without a hyphen index 1 does not exist and the call throws
            ' before the UPDATE runs, and any text after a second hyphen is dropped.
            objParam = Comando.Parameters.Add("@TDocTercero", SqlDbType.VarChar) : objParam.Value = sValorTercero.Split("-"c)(0)
            objParam = Comando.Parameters.Add("@NDocTercero", SqlDbType.VarChar) : objParam.Value = sValorTercero.Split("-"c)(1)
        Else
            ' Without ISNULL, a NULL in TDocTercero, NDocTercero or CodigoPag makes the comparison
            ' unknown, so this branch matches only rows where all three already have values.
            Comando.CommandText = "UPDATE CuentasMovLinea SET CodigoPag = @Valor WHERE IdKatios = @IdKatios AND Numero = @Numero AND CONVERT(VARCHAR(10),Fecha,111) = @Fecha AND (TDocTercero + '-' + NDocTercero) = @TDocNdoc AND Descripcion = @Descripcion AND Referencia = @Referencia AND CodigoPag = @CodigoPag AND ISNULL(CAST(Valor AS Decimal(18,0)),0) = @ValorMov "
        End If
        ' Each Nothing argument is sent as an empty string; a parameter left with no value would
        ' make the text command fail on the unsupplied placeholder.
        objParam = Comando.Parameters.Add("@Valor", SqlDbType.VarChar) : objParam.Value = If(sValor, String.Empty)
        ' The company filter here comes from gsIdKatios, not from the Me.Idkatios used by the
        ' other methods in this class.
        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : objParam.Value = If(gsIdKatios, String.Empty)
        objParam = Comando.Parameters.Add("@Numero", SqlDbType.VarChar) : objParam.Value = If(sNumero, String.Empty)
        ' @Fecha is compared with CONVERT style 111, which renders the stored date as yyyy/mm/dd,
        ' so sFecha must use that pattern; the time part of Fecha plays no role in the match.
        objParam = Comando.Parameters.Add("@Fecha", SqlDbType.VarChar) : objParam.Value = If(sFecha, String.Empty)
        objParam = Comando.Parameters.Add("@TDocNdoc", SqlDbType.VarChar) : objParam.Value = If(sTDocNdoc, String.Empty)
        objParam = Comando.Parameters.Add("@Descripcion", SqlDbType.VarChar) : objParam.Value = If(sDescripcion, String.Empty)
        objParam = Comando.Parameters.Add("@Referencia", SqlDbType.VarChar) : objParam.Value = If(sReferencia, String.Empty)
        objParam = Comando.Parameters.Add("@CodigoPag", SqlDbType.VarChar) : objParam.Value = If(sCodigoPag, String.Empty)
        ' Valor is cast to DECIMAL(18,0), which rounds away decimals, and a NULL Valor counts as
        ' 0. A stored 1500.60 therefore becomes 1501, so sValorMov should be the whole-number
        ' amount.
        objParam = Comando.Parameters.Add("@ValorMov", SqlDbType.VarChar) : objParam.Value = If(sValorMov, String.Empty)

        '----------------------------------------------------------------------------------------------------
        bok = GestorBD.sql_EjecutarProcedimientoXTransaccion(Comando, lError, sError)
        If lError = 0 Then
            Comando.Transaction.Commit()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            Comando.Transaction.Rollback()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return XMLResp
    End Function
    ''' <summary>
    ''' Writes a row identified by isNoRegistro in a company table through
    ''' SP_ADDMODELIRegistrosTabla. The row's values travel as one XML parameter rather than one
    ''' parameter per column, and isTipo is passed along as a selector, all inside a committed or
    ''' rolled-back transaction.
    ''' </summary>
    Public Function addModEliRegistrosTabla(ByVal isNombreTabla As String, ByVal isNoRegistro As String, ByVal sRegistrosTabla As String, ByVal isTipo As String) As XmlDocument
        Dim XMLResp As XmlDocument = New XmlDocument()
        Dim GestorBD As GSQL = New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim bok As Boolean
        Dim Comando As System.Data.SqlClient.SqlCommand
        Dim objParam As System.Data.SqlClient.SqlParameter = New System.Data.SqlClient.SqlParameter 'class SqlParameter class to pass parameter 
        Comando = GestorBD.crearTransaccion(lError, sError)

        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        '----------------------------------------------------------------
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_ADDMODELIRegistrosTabla"

        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@NombreTabla", SqlDbType.VarChar) : objParam.Value = isNombreTabla
        ' isNoRegistro is a string bound to a Decimal parameter, and ADO.NET converts it when the
        ' command runs. It must therefore be numeric text, for example 15, or the conversion fails
        ' at execution.
        objParam = Comando.Parameters.Add("@NoRegistro", SqlDbType.Decimal) : objParam.Value = isNoRegistro
        objParam = Comando.Parameters.Add("@Tipo", SqlDbType.VarChar) : objParam.Value = isTipo
        ' sRegistrosTabla goes as SqlDbType.Xml, so it must be well-formed XML; its element layout
        ' is whatever SP_ADDMODELIRegistrosTabla reads.
        objParam = Comando.Parameters.Add("@XRegistrosTabla", SqlDbType.Xml) : objParam.Value = sRegistrosTabla
        '----------------------------------------------------------------------------------------------------
        bok = GestorBD.sql_EjecutarProcedimientoXTransaccion(Comando, lError, sError)
        If lError = 0 Then
            Comando.Transaction.Commit()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            Comando.Transaction.Rollback()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return XMLResp
    End Function
    ''' <summary>
    ''' Sets an account's total and available amounts through SP_MODCuentaLineaTotDis in a
    ''' transaction. Both amounts arrive as Double and are bound to Decimal parameters, so they are
    ''' converted to decimal when the command runs.
    ''' </summary>
    Public Function UpdateCuentaTotalDisponible(ByVal isNoCuenta As String, ByVal isValorTotal As Double, ByVal isValorDisponible As Double) As XmlDocument
        Dim XMLResp As New XmlDocument
        Dim GestorBD As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim bok As Boolean
        Dim Comando As System.Data.SqlClient.SqlCommand

        Dim objParam As New SqlClient.SqlParameter
        Comando = GestorBD.crearTransaccion(lError, sError)

        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        '----------------------------------------------------------------
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_MODCuentaLineaTotDis"

        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@NoCuenta", SqlDbType.VarChar) : objParam.Value = isNoCuenta
        objParam = Comando.Parameters.Add("@VTotal", SqlDbType.Decimal) : objParam.Value = isValorTotal
        objParam = Comando.Parameters.Add("@VDisponible", SqlDbType.Decimal) : objParam.Value = isValorDisponible
        '----------------------------------------------------------------------------------------------------
        bok = GestorBD.sql_EjecutarProcedimientoXTransaccion(Comando, lError, sError)
        If lError = 0 Then
            Comando.Transaction.Commit()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            Comando.Transaction.Rollback()
            GestorBD.closeConnection()
            XMLResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lError & sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Return XMLResp
    End Function
    ''' <summary>
    ''' Read side of addModEliRegistrosTabla. It returns the rows SP_GetRegistrosTabla yields for
    ''' the given table name and the instance's company, unwrapped on success and as the ERROR 10
    ''' envelope on failure.
    ''' </summary>
    Public Function getRegistrosTabla(ByVal isNombreTabla As String) As XmlDocument
        Dim XMLResp As New XmlDocument
        Dim GestorBD As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim Comando As SqlClient.SqlCommand
        Dim objParam As New SqlClient.SqlParameter
        Comando = GestorBD.crearComando(lError, sError)
        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_GetRegistrosTabla"

        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@NombreTabla", SqlDbType.VarChar) : objParam.Value = isNombreTabla
        XMLResp = GestorBD.sql_SeleccionRegistrosXMLExplicit(Comando, lError, sError, False)
        If lError <> 0 Then
            XMLResp.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If
        Return XMLResp
    End Function
    ''' <summary>
    ''' Returns the columns SP_GetColumnasTabla reports for one table of the current company, the
    ''' read counterpart of addModEliColumnasTabla. Like the other get methods, it returns the
    ''' procedure's XML as is on success and the ERROR 10 envelope on failure.
    ''' </summary>
    Public Function getColumnasTabla(ByVal isNombreTabla As String) As XmlDocument
        Dim XMLResp As New XmlDocument
        Dim GestorBD As New GSQL(gsConexion)
        Dim lError As Long
        Dim sError As String
        Dim Comando As SqlClient.SqlCommand
        Dim objParam As New SqlClient.SqlParameter
        Comando = GestorBD.crearComando(lError, sError)
        If Comando Is Nothing Then
            GestorBD.closeConnection()
            Return Nothing
        End If
        Comando.CommandType = CommandType.StoredProcedure
        Comando.CommandText = "SP_GetColumnasTabla"

        objParam = Comando.Parameters.Add("@IdKatios", SqlDbType.VarChar) : objParam.Value = Me.Idkatios
        objParam = Comando.Parameters.Add("@NombreTabla", SqlDbType.VarChar) : objParam.Value = isNombreTabla
        XMLResp = GestorBD.sql_SeleccionRegistrosXMLExplicit(Comando, lError, sError, False)
        If lError <> 0 Then
            XMLResp.LoadXml("<RESPUESTA><ERROR>10</ERROR><DESCRIPCION>Error ejecutando sentencia</DESCRIPCION></RESPUESTA>")
        End If
        Return XMLResp
    End Function
End Class
