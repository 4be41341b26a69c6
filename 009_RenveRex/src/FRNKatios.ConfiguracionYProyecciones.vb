' Reads per-tenant settings and runs tenant-scoped queries and stored procedures, returning plain
' strings, DataSets, XML documents or objects deserialized from XML. Every method builds its own
' GSQL helper from gsConexion, and every query is filtered by the instance's tenant key, read from
' either Idkatios or gsIdKatios. Plain SQL text is built by concatenation with single quotes
' doubled, while stored procedures get typed SqlCommand parameters. The DataSet methods wrap their
' call in a transaction, committing only when the status code is zero and rolling back otherwise.
' The projection methods return the last XML child deserialized into a PrisaDex object, or a
' default instance when there are no children.
Imports System.IO
Imports System.Xml.XPath
Imports System.Environment
Imports System.Xml.Serialization
Imports WE7EncCLV
Imports System.Data.SqlClient
Imports System.Text.Encoding



Partial Public Class FRNKatios

    ''' <summary>
    ''' Computes the next sequential document name for a product folder by taking the highest Cons
    ''' stored for matching FileSystem rows and adding one. The result has the form
    ''' folder_product_number; for example folder "Contratos", product "15" and a current maximum of
    ''' 3 give "Contratos_15_4". If no rows match, ISNULL turns the missing maximum into 0, so the
    ''' first name is "Contratos_15_1". When the query reports a non-zero status, the string "-1" is
    ''' returned in place of a name.
    ''' </summary>
    Public Function getMaxDocProductoLocal(ByVal isTipoProd As String, ByVal isNProd As String, ByVal isTipoEjecucion As String, ByVal isCarpeta As String, ByVal isKAsociada As String) As String
        Dim iTamRta As Long
        Dim msDESC As String
        Dim msSql As String = String.Empty
        Dim mnMaxDocProducto As Long
        Dim msRespuesta As String
        Dim mNit As String
        Dim mRta As String

        Dim moSql As New GSQL(gsConexion)
        Dim mXML As New Xml.XmlDocument
        msRespuesta = ""
        msDESC = ""
        mNit = gsIdKatios

        Dim moGlobales As Globales = Globales.GetInstance()

        ' The stored PATH is normalized before it is compared with isCarpeta. First " \" is
        ' collapsed to "\". Then the prefix "Producto\<KASOCIADA>\<TipoProd>\<idProducto>\" is
        ' removed, using trimmed column values. Finally every remaining backslash is stripped.
        ' Each input has its single quotes doubled so it stays inside its quoted literal.
        msSql = "SELECT ISNULL(MAX(Cons),0) + 1 FROM FileSystem WHERE IdKatios='" & Replace(gsIdKatios, "'", "''") & "' AND REPLACE(REPLACE(REPLACE(PATH,' \','\'),'Producto\'+RTRIM(LTRIM(KASOCIADA))+'\'+RTRIM(LTRIM(TipoProd))+'\'+RTRIM(LTRIM(idProducto))+'\',''),'\','')='" & Replace(isCarpeta, "'", "''") & "'" & " AND TipoEjecucion='" & Replace(isTipoEjecucion, "'", "''") & "' AND TipoProd='" & Replace(isTipoProd, "'", "''") & "' AND idProducto='" & Replace(isNProd, "'", "''") & "' AND KASOCIADA= '" & Replace(isKAsociada, "'", "''") & "' "
        mnMaxDocProducto = moSql.sql_SeleccionValor(msSql, iTamRta, msDESC)
        ' A zero in iTamRta is taken as success here; any other value means the select failed.
        If iTamRta = 0 Then
            Return (isCarpeta & "_" & isNProd & "_" & CStr(mnMaxDocProducto))
        Else
            Return (-1)
        End If
    End Function

    ''' <summary>
    ''' Returns the products visible to a tenant and profile as XML. bNuevo only chooses which of
    ''' the two stored procedures runs; both take the same two quoted arguments.
    ''' </summary>
    Public Function getProductosxFondoDocumentos(ByVal isIdKatios As String, ByVal isPerfil As String, ByVal bNuevo As Boolean) As Xml.XmlDocument

        Dim mlSql As String
        Dim mRta As Boolean
        Dim msDESC As String
        Dim miTamRta As Long
        Dim moSql As New GSQL(gsConexion)
        Dim moGlobales As Globales = Globales.GetInstance()

        ' The text begins directly with the procedure name, with no EXEC keyword. SQL Server
        ' accepts this because the call is the first statement of the batch.
        If bNuevo Then
            mlSql = "SP_PRODUCTOSXSECPERFILNEW'" & Replace(isIdKatios, "'", "''") & "','" & Replace(isPerfil, "'", "''") & "'"
        Else
            mlSql = "SP_PRODUCTOSXSECPERFIL'" & Replace(isIdKatios, "'", "''") & "','" & Replace(isPerfil, "'", "''") & "'"
        End If


        Return (moSql.sql_SeleccionRegistrosXMLExplicit(mlSql, miTamRta, msDESC))

    End Function

    ''' <summary>
    ''' Reads the AjusteValor setting of the current tenant from KATIOS. The result is an empty
    ''' string when no row matches or the column is NULL.
    ''' </summary>
    Public Function getConfiguracionAjusteValor() As String

        Dim miTamRta As Long
        Dim msDESC As String
        Dim mlSql As String
        Dim mRta As String
        Dim moXML As New Xml.XmlDocument
        Dim moSql As New GSQL(gsConexion)

        ' FOR XML AUTO emits one KATIOS element per row with each column as an attribute, and
        ' omits the attribute when the value is NULL. The reading code below checks separately for
        ' a missing element and a missing attribute, and both cases give "". The nolock hint reads
        ' without taking shared locks.
        mlSql = " SELECT AjusteValor " & _
                " FROM KATIOS with(nolock) " & _
                "WHERE IDKATIOS='" & Replace(Me.Idkatios, "'", "''") & "' FOR XML AUTO,TYPE"

        moXML = moSql.sql_SeleccionRegistrosXML(mlSql, miTamRta, msDESC)

        ' The helper's result is read under a RESPUESTA root, which is why the node path is
        ' RESPUESTA/KATIOS.
        If Not moXML.SelectSingleNode("RESPUESTA/KATIOS") Is Nothing Then
            If Not moXML.SelectSingleNode("RESPUESTA/KATIOS").Attributes("AjusteValor") Is Nothing Then
                mRta = moXML.SelectSingleNode("RESPUESTA/KATIOS").Attributes("AjusteValor").Value
            Else
                mRta = ""
            End If
        Else
            mRta = ""
        End If

        Return mRta

    End Function

    ''' <summary>
    ''' Same lookup pattern as getConfiguracionAjusteValor, but for TipoCalculo. Afterwards the
    ''' connection is explicitly closed.
    ''' </summary>
    Public Function getConfiguracionCalculoFinanciero() As String

        Dim miTamRta As Long
        Dim msDESC As String
        Dim mlSql As String
        Dim mRta As String
        Dim moXML As New Xml.XmlDocument
        Dim moSql As New GSQL(gsConexion)

        mlSql = " SELECT TipoCalculo " & _
                " FROM KATIOS with(nolock) " & _
                "WHERE IDKATIOS='" & Replace(Me.Idkatios, "'", "''") & "' FOR XML AUTO,TYPE"

        moXML = moSql.sql_SeleccionRegistrosXML(mlSql, miTamRta, msDESC)

        If Not moXML.SelectSingleNode("RESPUESTA/KATIOS") Is Nothing Then
            If Not moXML.SelectSingleNode("RESPUESTA/KATIOS").Attributes("TipoCalculo") Is Nothing Then
                mRta = moXML.SelectSingleNode("RESPUESTA/KATIOS").Attributes("TipoCalculo").Value
            Else
                mRta = ""
            End If
        Else
            mRta = ""
        End If

        ' Any error raised while closing the connection is swallowed, so the value that was
        ' already read is still returned.
        Try
            moSql.closeConnection()
            moSql = Nothing
        Catch ex As Exception

        End Try

        Return mRta

    End Function

    ''' <summary>
    ''' Same lookup pattern for Dias360, returned as the raw attribute text, or "" when the row or
    ''' attribute is absent.
    ''' </summary>
    Public Function getConfiguracionDias360() As String

        Dim miTamRta As Long
        Dim msDESC As String
        Dim mlSql As String
        Dim mRta As String
        Dim moXML As New Xml.XmlDocument
        Dim moSql As New GSQL(gsConexion)

        mlSql = " SELECT Dias360 " & _
                " FROM KATIOS with(nolock) " & _
                "WHERE IDKATIOS='" & Replace(Me.Idkatios, "'", "''") & "' FOR XML AUTO,TYPE"

        moXML = moSql.sql_SeleccionRegistrosXML(mlSql, miTamRta, msDESC)

        If Not moXML.SelectSingleNode("RESPUESTA/KATIOS") Is Nothing Then
            If Not moXML.SelectSingleNode("RESPUESTA/KATIOS").Attributes("Dias360") Is Nothing Then
                mRta = moXML.SelectSingleNode("RESPUESTA/KATIOS").Attributes("Dias360").Value
            Else
                mRta = ""
            End If
        Else
            mRta = ""
        End If

        Return mRta

    End Function

    ''' <summary>
    ''' Reads VEXCEDENTE and returns it as a Boolean. If the row or attribute is absent, mRta keeps
    ''' its default of False.
    ''' </summary>
    Public Function getConfiguracionExcedente() As Boolean

        Dim miTamRta As Long
        Dim msDESC As String
        Dim mlSql As String
        Dim mRta As Boolean
        Dim moXML As New Xml.XmlDocument
        Dim moSql As New GSQL(gsConexion)

        mlSql = " SELECT VEXCEDENTE " & _
                " FROM KATIOS with(nolock) " & _
                "WHERE IDKATIOS='" & Replace(Me.Idkatios, "'", "''") & "' FOR XML AUTO,TYPE"

        moXML = moSql.sql_SeleccionRegistrosXML(mlSql, miTamRta, msDESC)

        If Not moXML.SelectSingleNode("RESPUESTA/KATIOS") Is Nothing Then
            If Not moXML.SelectSingleNode("RESPUESTA/KATIOS").Attributes("VEXCEDENTE") Is Nothing Then
                ' Assigning the attribute text to a Boolean relies on VB's implicit string
                ' conversion. Text such as "True" or "1" becomes True and "0" becomes False, while
                ' text that cannot be converted raises an exception here.
                mRta = moXML.SelectSingleNode("RESPUESTA/KATIOS").Attributes("VEXCEDENTE").Value
            End If
        End If

        Try
            moSql.closeConnection()
            moSql = Nothing
        Catch ex As Exception

        End Try

        Return mRta

    End Function

    ''' <summary>
    ''' Same lookup pattern for CargueTipoCuota. Unlike the other settings queries, this one omits
    ''' the nolock hint, so it reads under the default locking.
    ''' </summary>
    Public Function getConfiguracionCargueTipoCuota() As String

        Dim miTamRta As Long
        Dim msDESC As String
        Dim mlSql As String
        Dim mRta As String
        Dim moXML As New Xml.XmlDocument
        Dim moSql As New GSQL(gsConexion)

        mlSql = " SELECT CargueTipoCuota " & _
                " FROM KATIOS " & _
                "WHERE IDKATIOS='" & Replace(Me.Idkatios, "'", "''") & "' FOR XML AUTO,TYPE"

        moXML = moSql.sql_SeleccionRegistrosXML(mlSql, miTamRta, msDESC)

        If Not moXML.SelectSingleNode("RESPUESTA/KATIOS") Is Nothing Then
            If Not moXML.SelectSingleNode("RESPUESTA/KATIOS").Attributes("CargueTipoCuota") Is Nothing Then
                mRta = moXML.SelectSingleNode("RESPUESTA/KATIOS").Attributes("CargueTipoCuota").Value
            Else
                mRta = ""
            End If
        Else
            mRta = ""
        End If

        Try
            moSql.closeConnection()
            moSql = Nothing
        Catch ex As Exception

        End Try

        Return mRta

    End Function
    ''' <summary>
    ''' Runs SP_TCActividades for the current tenant inside a transaction and returns the result as
    ''' a DataSet. On a non-zero status the transaction is rolled back and whatever DataSet the
    ''' helper returned is still passed back.
    ''' </summary>
    Public Function empresa_MonActividades(ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isActividad As String) As DataSet

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        Dim moDs As New DataSet
        ' The command is created already bound to a transaction. That binding is what lets the
        ' Commit and Rollback calls below go through moCmd.Transaction.
        moCmd = moSql.crearTransaccion(iRta, sRta)

        ' If no command could be created, the method closes the connection and returns Nothing
        ' before touching any command property.
        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        End If
        moCmd.CommandType = CommandType.StoredProcedure
        moCmd.CommandText = "SP_TCActividades"
        moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        moParam.Value = Idkatios
        moParam = moCmd.Parameters.Add("@Proceso", SqlDbType.VarChar)
        moParam.Value = isProceso
        moParam = moCmd.Parameters.Add("@EGeneral", SqlDbType.VarChar)
        moParam.Value = isEstadoGeneral
        moParam = moCmd.Parameters.Add("@Actividad", SqlDbType.VarChar)
        moParam.Value = isActividad
        moDs = moSql.sql_SeleccionRegistrosDataSet(moCmd, iRta, sRta)

        ' The status set by the select decides the outcome: zero commits and anything else rolls
        ' back. The connection is closed on both paths.
        If iRta = 0 Then
            moCmd.Transaction.Commit()
            moSql.closeConnection()
        Else
            moCmd.Transaction.Rollback()
            moSql.closeConnection()
        End If
        Return (moDs)

    End Function

    'FASE TRES ---- BEGIN
    Public Function getTCProcesoV2(ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isIDRegional As String, ByVal isIDOficiona As String) As System.Data.DataSet

        ' Same transactional pattern as empresa_MonActividades, calling SP_TCProcesos with the
        ' region and office filters. empresa_MonProceso calls the same procedure but returns XML
        ' instead.
        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        Dim moDs As New DataSet
        moCmd = moSql.crearTransaccion(iRta, sRta)

        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        End If
        moCmd.CommandType = CommandType.StoredProcedure
        moCmd.CommandText = "SP_TCProcesos"
        moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
        moParam.Value = Idkatios
        moParam = moCmd.Parameters.Add("@Proceso", SqlDbType.VarChar)
        moParam.Value = isProceso
        moParam = moCmd.Parameters.Add("@EGeneral", SqlDbType.VarChar)
        moParam.Value = isEstadoGeneral
        moParam = moCmd.Parameters.Add("@IDRegional", SqlDbType.VarChar)
        moParam.Value = isIDRegional
        moParam = moCmd.Parameters.Add("@IDOficina", SqlDbType.VarChar)
        moParam.Value = isIDOficiona
        moDs = moSql.sql_SeleccionRegistrosDataSet(moCmd, iRta, sRta)

        If iRta = 0 Then
            moCmd.Transaction.Commit()
            moSql.closeConnection()
        Else
            moCmd.Transaction.Rollback()
            moSql.closeConnection()
        End If
        Return (moDs)

    End Function

    ''' <summary>
    ''' Fetches the day-by-day control board for the date in dDia, using the same transactional
    ''' DataSet pattern.
    ''' </summary>
    Public Function getTCProcesoMesV2(ByVal dDia As DateTime) As System.Data.DataSet

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        Dim moDs As New DataSet
        moCmd = moSql.crearTransaccion(iRta, sRta)

        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        End If
        moCmd.CommandType = CommandType.StoredProcedure
        moCmd.CommandText = "SP_GETTABLEROCONTROLDIAADIAGRANDE"

        moParam = moCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        moParam.Value = Idkatios
        ' The parameter is typed as SQL Date, so only the date part of dDia reaches the procedure.
        moParam = moCmd.Parameters.Add("@FECHA", SqlDbType.Date)
        moParam.Value = dDia
        moDs = moSql.sql_SeleccionRegistrosDataSet(moCmd, iRta, sRta)

        If iRta = 0 Then
            moCmd.Transaction.Commit()
            moSql.closeConnection()
        Else
            moCmd.Transaction.Rollback()
            moSql.closeConnection()
        End If
        Return (moDs)

    End Function

    ''' <summary>
    ''' Like getTCProcesoMesV2, but calls a different procedure and also narrows the result by
    ''' process type.
    ''' </summary>
    Public Function getTCProcesoDiaV2(ByVal dDia As DateTime, ByVal Proceso As String) As System.Data.DataSet

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        Dim moDs As New DataSet
        moCmd = moSql.crearTransaccion(iRta, sRta)

        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        End If
        moCmd.CommandType = CommandType.StoredProcedure
        moCmd.CommandText = "SP_GETTABLEROCONTROLDIA"

        moParam = moCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        moParam.Value = Idkatios
        moParam = moCmd.Parameters.Add("@FECHA", SqlDbType.Date)
        moParam.Value = dDia
        moParam = moCmd.Parameters.Add("@TIPOPROCESO", SqlDbType.VarChar)
        moParam.Value = Proceso
        moDs = moSql.sql_SeleccionRegistrosDataSet(moCmd, iRta, sRta)

        If iRta = 0 Then
            moCmd.Transaction.Commit()
            moSql.closeConnection()
        Else
            moCmd.Transaction.Rollback()
            moSql.closeConnection()
        End If
        Return (moDs)

    End Function

    ''' <summary>
    ''' Returns the GET_DEVOLUCIONUTILIDAD result for one Ctivo value as XML. It uses a plain
    ''' command with no transaction.
    ''' </summary>
    Public Function get_Devoluciones(ByVal ctivo As String) As System.Xml.XmlDocument

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim mXML As Xml.XmlDocument
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        ' crearComando, unlike crearTransaccion, gives a command with no transaction attached.
        ' That is why no commit or rollback follows in these XML methods.
        moCmd = moSql.crearComando(iRta, sRta)
        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        Else
            moCmd.CommandType = CommandType.StoredProcedure
            moCmd.CommandText = "GET_DEVOLUCIONUTILIDAD"
            moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            moParam.Value = Idkatios
            moParam = moCmd.Parameters.Add("@CTIVO", SqlDbType.VarChar)
            moParam.Value = ctivo
            mXML = New Xml.XmlDocument

            ' The helper's return value replaces the empty document created just above, so that
            ' empty instance is never used.
            mXML = moSql.sql_SeleccionRegistrosXMLExplicit(moCmd, iRta, sRta, False)

            Return mXML

        End If


    End Function

    ''' <summary>
    ''' Calls SP_TCProcesos with the same parameters as getTCProcesoV2, but returns its rows as XML
    ''' and opens no transaction.
    ''' </summary>
    Public Function empresa_MonProceso(ByVal isProceso As String, ByVal isEstadoGeneral As String, ByVal isIDRegional As String, ByVal isIDOficiona As String) As System.Xml.XmlDocument

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim mXML As Xml.XmlDocument
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        moCmd = moSql.crearComando(iRta, sRta)
        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        Else
            moCmd.CommandType = CommandType.StoredProcedure
            moCmd.CommandText = "SP_TCProcesos"
            moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            moParam.Value = Idkatios
            moParam = moCmd.Parameters.Add("@Proceso", SqlDbType.VarChar)
            moParam.Value = isProceso
            moParam = moCmd.Parameters.Add("@EGeneral", SqlDbType.VarChar)
            moParam.Value = isEstadoGeneral
            moParam = moCmd.Parameters.Add("@IDRegional", SqlDbType.VarChar)
            moParam.Value = isIDRegional
            moParam = moCmd.Parameters.Add("@IDOficina", SqlDbType.VarChar)
            moParam.Value = isIDOficiona
            mXML = New Xml.XmlDocument

            mXML = moSql.sql_SeleccionRegistrosXMLExplicit(moCmd, iRta, sRta, False)

            Return mXML

        End If


    End Function
    'FASE TRES ---- END

    Public Function empresa_AddPCuenta(isCuentas As PrisaDex.PCuentas, ByVal isIdKatios As String) As Xml.XmlDocument

        ' Inserts one bank-account row into PCuentas for the given tenant. The SQL is built from
        ' the fields of the PCuentas object, each placed in a quoted literal.
        Dim iRta As Long
        Dim sRta As String
        Dim mRtaXML As New Xml.XmlDocument
        Dim moRtaXML As New Xml.XmlDocument
        Dim mSql As String
        Dim moSql As New GSQL(gsConexion)
        Dim moGlobales As Globales = Globales.GetInstance()

        ' The column list and the order of the values appended below must stay aligned, because
        ' the values are matched to columns by position only.
        mSql = "insert into PCuentas(IdKatios, TDoc, NDoc, PCIdCuenta, PCIdBanco, PCNombreBanco, PCTipoCuenta, PCNoCuenta, PCDescTipoCuenta) values( "
        mSql += "'" & Replace(isIdKatios, "'", "''") & "', "
        mSql += "'" & Replace(isCuentas.tDocumento, "'", "''") & "', "
        mSql += "'" & Replace(isCuentas.nDococumento, "'", "''") & "', "
        mSql += "'" & Replace(isCuentas.PCIdCuenta, "'", "''") & "', "
        mSql += "'" & Replace(isCuentas.PCIdBanco, "'", "''") & "', "
        mSql += "'" & Replace(isCuentas.PCNombreBanco, "'", "''") & "', "
        ' PCTipoCuenta is converted with CStr so it is inserted as quoted text like the other
        ' values.
        mSql += "'" & Replace(CStr(isCuentas.PCTipoCuenta), "'", "''") & "', "
        mSql += "'" & Replace(isCuentas.PCNoCuenta, "'", "''") & "', "
        mSql += "'" & Replace(isCuentas.PCDescTipoCuenta, "'", "''") & "')"

        ' On success the caller receives a fixed RESPUESTA document with ERROR 0. On failure it
        ' receives the error document that Globales builds.
        If moSql.SQL_EjecutaSentencia(mSql, iRta, sRta) Then
            mRtaXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return mRtaXML
        Else
            ' The error detail joins the numeric code and the message with no separator. For
            ' example, code 2627 and message "dup" give "2627dup".
            Return moGlobales.ArmarRtaError("10003", CStr(iRta) + sRta)
        End If

    End Function

    ''' <summary>
    ''' Fetches a person's profile through SP_GetPersonasProfile for the current tenant, optionally
    ''' narrowed to one product and one type.
    ''' </summary>
    Public Function empresa_getPersonaProfile(ByVal sTDoc As String, ByVal sNDoc As String, _
                                              Optional ByVal sIdProducto As String = "", _
                                              Optional ByVal sTipo As String = "") As Xml.XmlDocument
        Dim miTamRta As Long
        Dim msDESC As String
        Dim moSql As New GSQL(gsConexion)
        Dim mXML As Xml.XmlDocument
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        moCmd = moSql.crearComando(miTamRta, msDESC)
        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        Else
            moCmd.CommandType = CommandType.StoredProcedure
            moCmd.CommandText = "SP_GetPersonasProfile"
            moParam = moCmd.Parameters.Add("@Tdoc", SqlDbType.VarChar)
            moParam.Value = sTDoc
            moParam = moCmd.Parameters.Add("@Ndoc", SqlDbType.VarChar)
            moParam.Value = sNDoc
            moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            moParam.Value = gsIdKatios
            moParam = moCmd.Parameters.Add("@IDProducto", SqlDbType.VarChar)
            ' A product id that is blank or not numeric is replaced by "-1", so the default ""
            ' and, for example, "abc" both send "-1", while "12" is sent unchanged.
            If sIdProducto.Trim.Equals(String.Empty) OrElse Not IsNumeric(sIdProducto) Then
                sIdProducto = "-1"
            End If
            moParam.Value = sIdProducto
            moParam = moCmd.Parameters.Add("@Tipo", SqlDbType.VarChar)
            moParam.Value = sTipo
            mXML = New Xml.XmlDocument

            mXML = moSql.sql_SeleccionRegistrosXMLExplicit(moCmd, miTamRta, msDESC, False)

            Return mXML

        End If

    End Function

    Public Function get_ProYComprasXML(ByVal isCtivo As String) As System.Xml.XmlDocument

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim mXML As Xml.XmlDocument
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        moCmd = moSql.crearComando(iRta, sRta)
        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        Else
            moCmd.CommandType = CommandType.StoredProcedure
            moCmd.CommandText = "SP_GETProYCompraC"
            moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            moParam.Value = Me.gsIdKatios
            moParam = moCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
            moParam.Value = isCtivo
            mXML = New Xml.XmlDocument

            mXML = moSql.sql_SeleccionRegistrosXMLExplicit(moCmd, iRta, sRta, False)

            Return mXML

        End If


    End Function
    ''' <summary>
    ''' Returns the raw XML of SP_GETProYVentasC for one Ctivo, with the same two parameters as
    ''' get_ProYComprasXML.
    ''' </summary>
    Public Function get_ProYVentasXML(ByVal isCtivo As String) As System.Xml.XmlDocument

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim mXML As Xml.XmlDocument
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        moCmd = moSql.crearComando(iRta, sRta)
        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        Else
            moCmd.CommandType = CommandType.StoredProcedure
            moCmd.CommandText = "SP_GETProYVentasC"
            moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            moParam.Value = Me.gsIdKatios
            moParam = moCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
            moParam.Value = isCtivo
            mXML = New Xml.XmlDocument

            mXML = moSql.sql_SeleccionRegistrosXMLExplicit(moCmd, iRta, sRta, False)

            Return mXML

        End If


    End Function
    ''' <summary>
    ''' Calls SP_GETProYCausarC and turns its XML into a PrisaDex.ProyCausar object. iResumen is
    ''' sent as an Int and isIdPrestamo as a Decimal; the defaults are 0 and -1.
    ''' </summary>
    Public Function get_ProYCausarC(ByVal isCtivo As String, Optional ByVal iResumen As Integer = 0, Optional ByVal isIdPrestamo As Double = -1) As PrisaDex.ProyCausar

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim mXML As Xml.XmlDocument
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        moCmd = moSql.crearComando(iRta, sRta)
        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        Else
            moCmd.CommandType = CommandType.StoredProcedure
            moCmd.CommandText = "SP_GETProYCausarC"
            moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            moParam.Value = Me.gsIdKatios
            moParam = moCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
            moParam.Value = isCtivo
            moParam = moCmd.Parameters.Add("@Resumen", SqlDbType.Int)
            moParam.Value = iResumen
            moParam = moCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
            moParam.Value = isIdPrestamo
            mXML = New Xml.XmlDocument

            mXML = moSql.sql_SeleccionRegistrosXMLExplicit(moCmd, iRta, sRta, False)

            ' The object starts as a new default instance, so it is returned unchanged when the
            ' root element has no children.
            Dim mProyCuasar As New PrisaDex.ProyCausar
            ' Each child element is deserialized on its own, and each pass overwrites the previous
            ' result. With three children only the third one is returned.
            For Each mxNodo As Xml.XmlNode In mXML.DocumentElement.ChildNodes
                Dim aSerializer As New XmlSerializer(mProyCuasar.GetType)
                Dim oReader1 As New System.Xml.XmlTextReader(New StringReader(mxNodo.OuterXml))
                mProyCuasar = CType(aSerializer.Deserialize(oReader1), PrisaDex.ProyCausar)
            Next

            Return mProyCuasar

        End If

    End Function
    ''' <summary>
    ''' Same fetch-and-deserialize pattern as get_ProYCausarC, calling SP_GETProYCompraC and
    ''' producing a PrisaDex.ProyCompra.
    ''' </summary>
    Public Function get_ProYComprasC(ByVal isCtivo As String, Optional ByVal iResumen As Integer = 0, Optional ByVal isIdPrestamo As Double = -1) As PrisaDex.ProyCompra

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim mXML As Xml.XmlDocument
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        moCmd = moSql.crearComando(iRta, sRta)
        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        Else
            moCmd.CommandType = CommandType.StoredProcedure
            moCmd.CommandText = "SP_GETProYCompraC"
            moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            moParam.Value = Me.gsIdKatios
            moParam = moCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
            moParam.Value = isCtivo
            moParam = moCmd.Parameters.Add("@Resumen", SqlDbType.Int)
            moParam.Value = iResumen
            moParam = moCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
            moParam.Value = isIdPrestamo
            mXML = New Xml.XmlDocument

            mXML = moSql.sql_SeleccionRegistrosXMLExplicit(moCmd, iRta, sRta, False)

            Dim mProyCompra As New PrisaDex.ProyCompra
            For Each mxNodo As Xml.XmlNode In mXML.DocumentElement.ChildNodes
                Dim aSerializer As New XmlSerializer(mProyCompra.GetType)
                Dim oReader1 As New System.Xml.XmlTextReader(New StringReader(mxNodo.OuterXml))
                mProyCompra = CType(aSerializer.Deserialize(oReader1), PrisaDex.ProyCompra)
            Next

            Return mProyCompra

        End If

    End Function
    Public Function get_ProYAjusteC(ByVal isCtivo As String, Optional ByVal iResumen As Integer = 0, Optional ByVal isIdPrestamo As Double = -1, Optional ByVal iID As Integer = 0) As PrisaDex.ProyAjustes

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim mXML As Xml.XmlDocument
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        moCmd = moSql.crearComando(iRta, sRta)
        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        Else
            moCmd.CommandType = CommandType.StoredProcedure
            moCmd.CommandText = "SP_GETProYAjustesC"
            moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            moParam.Value = Me.gsIdKatios
            moParam = moCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
            moParam.Value = isCtivo
            moParam = moCmd.Parameters.Add("@Resumen", SqlDbType.Int)
            moParam.Value = iResumen
            moParam = moCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
            moParam.Value = isIdPrestamo
            moParam = moCmd.Parameters.Add("@ID", SqlDbType.Int)
            moParam.Value = iID
            mXML = New Xml.XmlDocument

            mXML = moSql.sql_SeleccionRegistrosXMLExplicit(moCmd, iRta, sRta, False)

            Dim mProyAjustes As New PrisaDex.ProyAjustes
            For Each mxNodo As Xml.XmlNode In mXML.DocumentElement.ChildNodes
                Dim aSerializer As New XmlSerializer(mProyAjustes.GetType)
                Dim oReader1 As New System.Xml.XmlTextReader(New StringReader(mxNodo.OuterXml))
                mProyAjustes = CType(aSerializer.Deserialize(oReader1), PrisaDex.ProyAjustes)
            Next

            Return mProyAjustes

        End If

    End Function

    Function get_ProYPagoC(ByVal isCtivo As String, Optional ByVal iResumen As Integer = 0, Optional ByVal isIdPrestamo As Double = -1, Optional ByVal iID As Integer = 0) As PrisaDex.ProyPagos

        Dim iRta As Long
        Dim sRta As String
        Dim moSql As New GSQL(gsConexion)
        Dim mXML As Xml.XmlDocument
        Dim moCmd As SqlClient.SqlCommand
        Dim moParam As New SqlClient.SqlParameter
        moCmd = moSql.crearComando(iRta, sRta)
        If moCmd Is Nothing Then
            moSql.closeConnection()
            Return Nothing
        Else
            moCmd.CommandType = CommandType.StoredProcedure
            moCmd.CommandText = "SP_GETProYPagosC"
            moParam = moCmd.Parameters.Add("@IDKatios", SqlDbType.VarChar)
            moParam.Value = Me.gsIdKatios
            moParam = moCmd.Parameters.Add("@Ctivo", SqlDbType.VarChar)
            moParam.Value = isCtivo
            moParam = moCmd.Parameters.Add("@Resumen", SqlDbType.Int)
            moParam.Value = iResumen
            moParam = moCmd.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
            moParam.Value = isIdPrestamo
            moParam = moCmd.Parameters.Add("@ID", SqlDbType.Int)
            moParam.Value = iID
            mXML = New Xml.XmlDocument

            mXML = moSql.sql_SeleccionRegistrosXMLExplicit(moCmd, iRta, sRta, False)

            Dim mProyPagos As New PrisaDex.ProyPagos
            ' As in the other projection methods, only the last child element is kept, and an
            ' empty result leaves the default ProyPagos instance.
            For Each mxNodo As Xml.XmlNode In mXML.DocumentElement.ChildNodes
                Dim aSerializer As New XmlSerializer(mProyPagos.GetType)
                Dim oReader1 As New System.Xml.XmlTextReader(New StringReader(mxNodo.OuterXml))
                mProyPagos = CType(aSerializer.Deserialize(oReader1), PrisaDex.ProyPagos)
            Next

            Return mProyPagos

        End If

    End Function

End Class
