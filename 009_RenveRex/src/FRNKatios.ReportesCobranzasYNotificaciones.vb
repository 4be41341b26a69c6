' Runs SQL against the company database and hands results back as XmlDocument objects, mostly in a
' RESPUESTA envelope whose ERROR element is 0 on success. The reporting methods run a stored
' procedure or read a view for one loan. The collection methods insert, change and list
' PrstmsCobranzas notes, and addCobranza first writes a journal entry through
' crearTransaccionDiario. The liquidation and capture methods rewrite PRSTMSLIQUIDACIONES and
' ValoresCapturasDinamicas rows from caller XML. The notification methods read companies,
' contacts, journal rows, channels and notifications, and update states inside transactions. Each
' method opens its own GSQL, and most filter by the instance's gsIdKatios.
Imports System.Xml
Imports PrisaDex
Imports PrisaDex.CLib
Imports PrisaDex.ClStrings

Partial Public Class FRNKatios


#Region "Reportes"

    ''' <summary>
    ''' Runs SP_GetReporteIntereses with the company key and the caller's filters, returning the
    ''' procedure's XML or an ERROR 10003 envelope. It connects through Me.Conexion, while the other
    ''' methods here use gsConexion.
    ''' </summary>
    Public Function empresa_ReportesIntereses(iTipoEjecucion As Integer, dFechaReporte As Date, sCtivo As String, sMetodo As String) As XmlDocument

        Dim SQL As New GSQL(Me.Conexion)

        Dim acmd As SqlClient.SqlCommand
        Dim param As New SqlClient.SqlParameter

        Dim noError As Int64
        Dim sError As String = ""
        Dim docRta As New XmlDocument

        ' crearComando signals failure by returning Nothing and filling noError and sError, so the
        ' connection is closed before the envelope is returned.
        acmd = SQL.crearComando(noError, sError)
        If acmd Is Nothing Then
            SQL.closeConnection()
            docRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & noError & sError & "</DESCRIPCION></RESPUESTA>")
            Return docRta
        End If

        acmd.CommandType = CommandType.StoredProcedure
        acmd.CommandText = "SP_GetReporteIntereses"

        param = acmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        param.Value = gsIdKatios

        param = acmd.Parameters.Add("@TIPOEJECUCION", SqlDbType.Int)
        param.Value = iTipoEjecucion

        param = acmd.Parameters.Add("@FECHAGEN", SqlDbType.Date)
        ' .Date drops the time part, so the procedure receives only the calendar day.
        param.Value = dFechaReporte.Date

        param = acmd.Parameters.Add("@Ctivo", SqlDbType.BigInt)
        ' The string goes into a BigInt parameter, and ADO.NET converts it when the command runs,
        ' so a non-numeric sCtivo fails at execution rather than here.
        param.Value = sCtivo

        param = acmd.Parameters.Add("@Metodo", SqlDbType.VarChar)
        param.Value = sMetodo

        ' The document from the query replaces docRta, and on error it is reloaded below with the
        ' envelope.
        docRta = SQL.sql_SeleccionRegistrosXMLExplicit(acmd, noError, sError, False)

        ' Both branches close the connection and swallow any exception from closing, so a close
        ' failure never replaces the query result.
        If noError = 0 Then
            Try
                SQL.closeConnection()
                SQL = Nothing
            Catch ex As Exception

            End Try

        Else
            Try
                SQL.closeConnection()
                SQL = Nothing
            Catch ex As Exception

            End Try

            ' The number and text are joined with no separator: noError 208 and sError "Invalid
            ' object" give "208Invalid object".
            docRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & noError & sError & "</DESCRIPCION></RESPUESTA>")

        End If

        Return docRta

    End Function

    ''' <summary>
    ''' Reads every column of the named view for one loan (column LIBRANZA). ELEMENTS XSINIL makes
    ''' each row a row element with one child per column, and NULL columns appear as xsi:nil
    ''' elements instead of being left out.
    ''' </summary>
    Public Function get_ReporteInteresesAnticipadosViews(ByVal sNameView As String, ByVal idPrestamo As String) As XmlDocument
        Dim noError As Int64
        Dim sError As String
        Dim docRta As New XmlDocument

        Dim SQL As New GSQL(gsConexion)

        ' The view name is bracket-quoted by nombreObjetoSQL and quotes in the loan id are
        ' doubled, so 12'3 becomes '12''3'.
        Dim sFrom = "SELECT * FROM " & nombreObjetoSQL(sNameView) & " WHERE LIBRANZA = '" & Replace(idPrestamo, "'", "''") & "' FOR XML RAW, TYPE, ELEMENTS XSINIL"

        docRta = SQL.sql_SeleccionRegistrosXML(sFrom, noError, sError)

        If noError = 0 Then
            Try
                SQL.closeConnection()
                SQL = Nothing
            Catch ex As Exception

            End Try

            Return docRta

        Else
            Try
                SQL.closeConnection()
                SQL = Nothing
            Catch ex As Exception

            End Try

            docRta.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & noError & sError & "</DESCRIPCION></RESPUESTA>")

            Return docRta
        End If

    End Function

    ''' <summary>
    ''' Splits the name on dots and wraps each part in brackets, so "dbo.Vista" becomes
    ''' "[dbo].[Vista]". A part that is already bracketed is unwrapped first, so it is not wrapped
    ''' twice.
    ''' </summary>
    Private Shared Function nombreObjetoSQL(ByVal sNombre As String) As String
        Dim partes As String() = sNombre.Split("."c)
        For i As Integer = 0 To partes.Length - 1
            Dim p As String = partes(i).Trim()
            ' Requiring at least two characters keeps Substring's length from going negative, and
            ' "[]" unwraps to an empty part that is wrapped again as "[]".
            If p.Length >= 2 AndAlso p.StartsWith("[") AndAlso p.EndsWith("]") Then
                ' An escaped "]]" inside brackets is turned back into "]" before the part is
                ' escaped again, so "[a]]b]" ends up as "[a]]b]" and not "[a]]]]b]".
                p = p.Substring(1, p.Length - 2).Replace("]]", "]")
            End If
            ' Every "]" is doubled inside the new brackets, so a bare part a]b becomes [a]]b].
            partes(i) = "[" & p.Replace("]", "]]") & "]"
        Next
        ' An empty name splits into one empty part and comes back as "[]".
        Return String.Join(".", partes)
    End Function

#End Region

#Region "Cobranzas"

    ''' <summary>
    ''' Overwrites observation, commitment date, type and generation of one note, found by company,
    ''' loan and note id. It returns ERROR 0 when SQL_EjecutaSentencia reports True, ArmarRtaError
    ''' 10003 when it does not, and ERROR 1 with the exception message if anything throws.
    ''' </summary>
    Public Function modCobranza(usuario As String, idPrestamo As String, Observacion As String, sFechaCompromiso As String, sTipo As String, sGeneracion As String, sIdCobranza As String) As XmlDocument
        Dim SQL As New GSQL(gsConexion)
        Dim docResp As New XmlDocument
        Dim objPrstmo As New PRSTSM
        Dim sNumeroTarea As String = "0630"
        Dim docRespPlanes As New XmlDocument
        Try
            Dim oGlobales As Globales = Globales.GetInstance
            Dim sSelect As String
            Dim sFrom As String

            sFrom = "UPDATE PrstmsCobranzas SET "
            sFrom += "observacion=" & "'" & Replace(Observacion, "'", "''") & "'" & ","
            sFrom += "fechaCompromiso=" & "'" & Replace(sFechaCompromiso, "'", "''") & "'" & ","
            sFrom += "tipo=" & "'" & Replace(sTipo, "'", "''") & "'" & ","
            sFrom += "generacion=" & "'" & Replace(sGeneracion, "'", "''") & "'"
            ' The closing quote of the generacion literal separates it from WHERE, so SQL Server
            ' parses it without a space.
            sFrom &= "WHERE idkatios='" & gsIdKatios & "' and idprestamo='" & Replace(idPrestamo, "'", "''") & "' and idcobranza='" & Replace(sIdCobranza, "'", "''") & "'"


            Dim noError As Int64
            Dim sError As String

            If SQL.SQL_EjecutaSentencia(sFrom, noError, sError) = True Then
                docResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return docResp
            End If
            Return oGlobales.ArmarRtaError("10003", noError & sError)
        Catch ex As Exception
            ' ERROR 1 marks a thrown exception, apart from the 10003 that a failed statement
            ' returns.
            docResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return docResp
        End Try
    End Function


    ''' <summary>
    ''' Loads the loan, writes a journal transaction for task 0630 and checks it, hands its IdDiario
    ''' to the loan's add_Cobranza, and then inserts the note. The journal entry and add_Cobranza
    ''' run before the insert, and nothing in this method undoes them if the insert fails.
    ''' </summary>
    Public Function addCobranza(usuario As String, idPrestamo As String, Observacion As String, sFechaCompromiso As String, sTipo As String, sGeneracion As String) As XmlDocument
        Dim SQL As New GSQL(gsConexion)
        Dim docResp As New XmlDocument
        Dim objPrstmo As New PRSTSM
        Dim sNumeroTarea As String = "0630"
        Dim docRespPlanes As New XmlDocument
        Dim sIdDiario As String
        Try
            objPrstmo = get_OPrestamo(idPrestamo, "1")

            ' usuario must read "TDoc-NDoc": "CC-123" gives TDoc "CC" and NDoc "123". Without a
            ' hyphen, index 1 throws, and the Catch turns that into ERROR 1.
            docRespPlanes = crearTransaccionDiario(sNumeroTarea, 0, objPrstmo.TDoc.Trim & "-" & objPrstmo.NDoc.Trim, objPrstmo.Descripcion, objPrstmo.IdPrestamo, String.Empty, String.Empty, Nothing, "P", "0", "0", "", usuario.Split("-")(0), usuario.Split("-")(1))
            ' A response with no ERROR node makes SelectSingleNode return Nothing, and reading
            ' InnerText then throws into the Catch.
            If Not docRespPlanes.SelectSingleNode("//ERROR").InnerText = "0" Then
                Throw New Exception("Error creando transaccion en el diario")
            End If

            ' IdDiario, CodCtivo and Ctivo must all be present, but only IdDiario is read
            ' afterwards.
            If docRespPlanes.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If docRespPlanes.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If docRespPlanes.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")

            End If

            sIdDiario = docRespPlanes.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText

            objPrstmo.add_Cobranza(Observacion, usuario.Split("-")(0), usuario.Split("-")(1), sIdDiario)

            Dim oGlobales As Globales = Globales.GetInstance

            Dim sSelect As String
            Dim sFrom As String
            Dim noError As Int64
            Dim sError As String

            ' The next note id is the loan's highest note id plus one: with notes 1, 2 and 4 the new
            ' one gets 5, and with none it gets 1.
            sFrom = "select isnull(max(cast(idCobranza as decimal(18,0))),0) from PrstmsCobranzas where IdKatios='" & gsIdKatios & "' and idprestamo='" & Replace(idPrestamo, "'", "''") & "'"
            ' Casting to decimal(18,0) before MAX compares ids as numbers, so "10" beats "9". As
            ' text it would lose.
            Dim idUltCobranza As Decimal

            ' ISNULL in the query makes the value 0 when the loan has no notes, so CDec gets a
            ' number and the id becomes 1.
            idUltCobranza = CDec(SQL.sql_SeleccionValor(sFrom, noError, sError))
            idUltCobranza = idUltCobranza + 1

            sFrom = "INSERT INTO PrstmsCobranzas (IDKATIOS,IDPRESTAMO,IDCOBRANZA,FECHA,TDOC,NDOC,FECHACOMPROMISO,TIPO,Generacion,OBSERVACION) VALUES("
            sFrom &= "'" & gsIdKatios & "',"
            sFrom &= "'" & Replace(idPrestamo, "'", "''") & "',"
            ' The decimal is written as its plain text in quotes, so id 5 is stored as '5'.
            sFrom &= "'" & idUltCobranza & "',"
            ' In a .NET custom format "/" is the current culture's date separator, so the
            ' literal's separator follows the server culture.
            sFrom &= "'" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "',"
            ' The note's TDoc and NDoc are the acting user's, taken from usuario.
            ' getCobranzaxPrestamo joins PERSONAS on these columns.
            sFrom &= "'" & Replace(usuario.Split("-")(0), "'", "''") & "',"
            sFrom &= "'" & Replace(usuario.Split("-")(1), "'", "''") & "',"
            sFrom &= "'" & Replace(sFechaCompromiso, "'", "''") & "',"
            sFrom &= "'" & Replace(sTipo, "'", "''") & "',"
            sFrom &= "'" & Replace(sGeneracion, "'", "''") & "',"
            sFrom &= "'" & Replace(Observacion, "'", "''") & "')"

            If SQL.SQL_EjecutaSentencia(sFrom, noError, sError) = True Then
                docResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                Return docResp
            End If
            Return oGlobales.ArmarRtaError("10003", noError & sError)
        Catch ex As Exception
            docResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & ex.Message & "</DESCRIPCION></RESPUESTA>")
            Return docResp
        End Try
    End Function

    ''' <summary>
    ''' Returns a loan's notes through ejecutarQueryGenerico in mode "1". The filter uses Idkatios,
    ''' where most other methods in this class use gsIdKatios.
    ''' </summary>
    Public Function getCobranzaxPrestamo(ByVal idPrestamo As String) As XmlDocument
        Dim docResp As New XmlDocument
        Dim sSQL As String

        ' Newest note first, and a missing commitment date shows as today. Tipo and Generacion are
        ' looked up in parameter groups 125 and 116 of the fixed company 'OBRILIO', whatever
        ' Idkatios is. They read "Nivel-Descripcion", or "0-SIN TIPO" and "0-SIN ESTADO" when not
        ' found. The inner join drops notes whose TDoc and NDoc have no PERSONAS row. FOR XML AUTO
        ' names each element COBRANZA, after the derived table.
        sSQL = "SELECT * FROM ( " &
               "SELECT PR.IdKatios,PR.IdPrestamo,PR.IdCobranza,PR.Fecha, PR.Tdoc,PR.NDoc, PR.Observacion, ISNULL(PR.FechaCompromiso,GETDATE()) AS FechaCompromiso, ISNULL(CAST(tbl.Nivel AS VARCHAR(20)) + '-' + tbl.Descripcion,'0-SIN TIPO') AS Tipo, ISNULL(CAST(tbl2.Nivel AS VARCHAR(20)) + '-' + tbl2.Descripcion,'0-SIN ESTADO') AS Generacion, PER.NOMBRES " &
               "FROM PrstmsCobranzas PR " &
               "INNER JOIN PERSONAS PER ON PER.IDKATIOS=PR.IDKATIOS AND PER.TDOC=PR.TDOC AND PER.NDOC = PR.NDOC " &
               "LEFT JOIN TBLParametros tbl WITH(NOLOCK) ON tbl.IDKatios = 'OBRILIO' AND tbl.Grupo = '125' AND tbl.Nivel = PR.Tipo " &
               "LEFT JOIN TBLParametros tbl2 WITH(NOLOCK) ON tbl2.IDKatios = 'OBRILIO' AND tbl2.Grupo = '116' AND tbl2.Nivel = PR.Generacion " &
               "WHERE PR.IDKATIOS='" & Idkatios & "' AND IDPRESTAMO='" & Replace(idPrestamo, "'", "''") & "' " &
               ") COBRANZA ORDER BY IDCOBRANZA DESC FOR XML AUTO,TYPE "
        docResp = ejecutarQueryGenerico(sSQL, "1")
        Return docResp
    End Function
#End Region

    ''' <summary>
    ''' xmlLiquidaciones must carry RESPUESTA/PRSTMSLIQUIDACIONES with CTIVO, VALOR,
    ''' FECHAVENCIMIENTO, XMLVALORES, TIPO and IDKATIOS attributes. If one is missing,
    ''' SelectSingleNode returns Nothing and InnerText throws. The company key comes from the XML,
    ''' not from the instance. The journal entry for task 0041 is written before the update, and
    ''' when it is not created ERROR 10004 is returned without updating.
    ''' </summary>
    Public Function SP_updPrstmsLiquidaciones(Tdoc As String, ndoc As String, xmlLiquidaciones As String) As XmlDocument
        Dim SQL As String
        Dim docLiquidacion As New XmlDocument
        Dim docResp As New XmlDocument
        docLiquidacion.LoadXml(xmlLiquidaciones)
        ' CTIVO is read from the XML for the journal reference, and Tdoc and ndoc are passed as
        ' the acting person for the entry.
        Dim docDiario As XmlDocument = crearTransaccionDiario("0041", 0, "", "Actualización Valores prstmsliquidaciones", "6901", docLiquidacion.SelectSingleNode("RESPUESTA/PRSTMSLIQUIDACIONES/@CTIVO").InnerText, "", Nothing, "P", "0", "0", "", Tdoc, ndoc)
        If docDiario Is Nothing OrElse docDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
            docResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>Error creando transaccion en el diario</DESCRIPCION></RESPUESTA>")
            Return docResp
        End If

        SQL = "UPDATE PRSTMSLIQUIDACIONES SET "
        SQL += " VALOR='" & Replace(docLiquidacion.SelectSingleNode("RESPUESTA/PRSTMSLIQUIDACIONES/@VALOR").InnerText, "'", "''") & "'"
        SQL += " ,FECHAVENCIMIENTO='" & Replace(docLiquidacion.SelectSingleNode("RESPUESTA/PRSTMSLIQUIDACIONES/@FECHAVENCIMIENTO").InnerText, "'", "''") & "' "
        SQL += " ,XMLVALORES='" & Replace(docLiquidacion.SelectSingleNode("RESPUESTA/PRSTMSLIQUIDACIONES/@XMLVALORES").InnerText, "'", "''") & "' "
        ' FECHAGENERACION takes the database server's clock, not a value from the XML.
        SQL += " ,FECHAGENERACION=GETDATE() "
        ' The row is identified by CTIVO, TIPO and the XML's IDKATIOS together, with quotes
        ' doubled in each value.
        SQL += " WHERE CTIVO='" & Replace(docLiquidacion.SelectSingleNode("RESPUESTA/PRSTMSLIQUIDACIONES/@CTIVO").InnerText, "'", "''") & "'"
        SQL += " AND TIPO='" & Replace(docLiquidacion.SelectSingleNode("RESPUESTA/PRSTMSLIQUIDACIONES/@TIPO").InnerText, "'", "''") & "' "
        SQL += " AND IDKATIOS='" & Replace(docLiquidacion.SelectSingleNode("RESPUESTA/PRSTMSLIQUIDACIONES/@IDKATIOS").InnerText, "'", "''") & "' "

        docResp = ejecutarQueryGenerico(SQL, "1", "1")
        Return docResp
    End Function

    ''' <summary>
    ''' Lists one person's liquidations of one type, with VALORCUOTA renamed ValorCuotaCorriente and
    ''' each row as a LIQUIDACION element. Rows are ordered by due date ascending, and for equal due
    ''' dates by IdPrestamo descending.
    ''' </summary>
    Public Function SP_GetLiquidacionXDocumento(Tdoc As String, ndoc As String, tipo As String) As XmlDocument
        Dim SQL As String
        Dim docResp As New XmlDocument
        SQL = "SELECT * FROM (" &
                "SELECT LIQ.Ctivo,LIQ.VALORCUOTA ValorCuotaCorriente,LIQ.IdPrestamo, LIQ.VALOR, LIQ.FECHAVENCIMIENTO, LIQ.XMLVALORES,LIQ.TIPO " &
                "FROM PRSTMSLiquidaciones LIQ " &
                " WHERE LIQ.IdKatios='" & Idkatios & "' AND LIQ.TDoc='" & Replace(Tdoc, "'", "''") & "' AND LIQ.NDoc='" & Replace(ndoc, "'", "''") & "' and LIQ.TIPO='" & Replace(tipo, "'", "''") & "')" &
                "AS LIQUIDACION ORDER BY FECHAVENCIMIENTO, IDPRESTAMO DESC FOR XML AUTO,TYPE "
        docResp = ejecutarQueryGenerico(SQL, "1")
        Return docResp
    End Function
    ''' <summary>
    ''' Reports whether the Ctivo has a RETAN liquidation due strictly after dFechaVenc. A row due
    ''' exactly at dFechaVenc is not counted, so for such a row alone the answer is False.
    ''' </summary>
    Public Function tieneFechasPosteriores(ByVal sCtivo As String, dFechaVenc As Date) As Boolean
        Dim cant As Integer = 0
        Dim respuesta As String
        Dim sSQL As String
        ' "yyyyMMdd HH:mm:ss" with the invariant culture produces a date literal that SQL Server
        ' reads the same way under any language setting.
        sSQL = "SELECT COUNT(CTIVO) FROM PRSTMSLiquidaciones WHERE IDKATIOS ='" & gsIdKatios & "' AND CTIVO='" & Replace(sCtivo, "'", "''") & "' AND FECHAVENCIMIENTO >'" & dFechaVenc.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND TIPO='RETAN' "
        respuesta = ejecutarQueryGenerico(sSQL, 2, "0")
        ' A reply that is not numeric leaves the count at 0, so the method answers False instead
        ' of throwing.
        If IsNumeric(respuesta) Then
            cant = CInt(respuesta)
        End If
        If cant > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' sValores must hold RESPUESTA/CAPTURAS elements with Descripcion and Valor attributes, one of
    ''' them with Descripcion Numero_Obligacion. Without that entry SelectSingleNode returns Nothing
    ''' and the method throws. The IdCaptura found for that value keys the updates. The lookup
    ''' matches on description and value only.
    ''' </summary>
    Public Function upd_CapturasDinamicas(usuarioActivo As String, idProducto As String, sValores As String) As XmlDocument
        Dim sSQL As String
        Dim idCaptura As String
        Dim docResp As New XmlDocument
        Dim docValores As New XmlDocument
        docValores.LoadXml(sValores)
        sSQL = "select IdCaptura from ValoresCapturasDinamicas where Descripcion='Numero_Obligacion' and Valor='" & Replace(docValores.SelectSingleNode("RESPUESTA/CAPTURAS[@Descripcion='Numero_Obligacion']").Attributes("Valor").InnerText, "'", "''") & "'"
        idCaptura = ejecutarQueryGenerico(sSQL, "2", "0")
        ' The journal entry for task 0041 is written before the updates, and its response is what
        ' the method returns. The results of the updates are not reflected in it.
        docResp = crearTransaccionDiario("0041", 0, usuarioActivo, "Actualización Capturas Retanqueo", "6901", "", "", Nothing, "P", "0", "0", "", usuarioActivo.Split("-")(0), usuarioActivo.Split("-")(1), idProducto)
        ' Each CAPTURAS entry, Numero_Obligacion included, rewrites the value of the row with the
        ' same description under that IdCaptura and product. Descriptions with no existing row are
        ' not created.
        For Each nodo As XmlNode In docValores.SelectNodes("RESPUESTA/CAPTURAS")
            sSQL = "update ValoresCapturasDinamicas  set valor='" & Replace(nodo.Attributes("Valor").InnerText, "'", "''") & "' where idkatios='" & Idkatios & "' and idCaptura='" & Replace(idCaptura, "'", "''") & "' and noProducto='" & Replace(idProducto, "'", "''") & "' and descripcion='" & Replace(nodo.Attributes("Descripcion").InnerText, "'", "''") & "' "
            ejecutarQueryGenerico(sSQL, "1", "0")
        Next
        Return docResp
    End Function
    ''' <summary>
    ''' Creates a new capture id "EST_03_" plus the count of this product's EST_03_
    ''' Numero_Obligacion rows plus one, so with two existing rows the id is EST_03_3. Then it
    ''' stores each CAPTURAS value under that id through agregarValorCapturaDinamica. It returns the
    ''' input document as parsed.
    ''' </summary>
    Public Function agregarRetanqueo(idProducto As String, sValores As String) As XmlDocument
        Dim sSQL As String
        Dim idCaptura As String
        Dim docResp As New XmlDocument
        docResp.LoadXml(sValores)

        sSQL = "select COUNT(DESCRIPCION)+1 from ValoresCapturasDinamicas where NoProducto='" & Replace(idProducto, "'", "''") & "' and Descripcion='Numero_Obligacion' AND IdCaptura LIKE 'EST_03_%'"
        idCaptura = ejecutarQueryGenerico(sSQL, "2", "0")
        idCaptura = "EST_03_" & idCaptura
        For Each nodo As XmlNode In docResp.SelectNodes("RESPUESTA/CAPTURAS")
            agregarValorCapturaDinamica("NULL", "NULL", idCaptura, nodo.Attributes("Valor").InnerText, Idkatios, nodo.Attributes("Descripcion").InnerText, idProducto)
        Next

        Return docResp
    End Function

#Region "Notificaciones"
    ''' <summary>
    ''' Lists the companies marked to notify, with trimmed key, database, name and IUEmpresa. It
    ''' uses the SQLSTR app setting rather than the instance connection. If SQLSTR is missing,
    ''' AppSettings returns Nothing and ToString throws.
    ''' </summary>
    Public Function getEmpresasKatiosNotifican() As XmlDocument
        Dim noError As Int64
        Dim sError As String = ""

        Dim cKatios = System.Configuration.ConfigurationManager.AppSettings("SQLSTR").ToString

        Dim SQL As New GSQL(cKatios)

        Dim sSQL As String
        Dim docRta As New XmlDocument

        ' ISNULL(Notifica, 0) treats a NULL flag as not notifying. FOR XML AUTO names each row
        ' Katios, after the table.
        sSQL = "SELECT LTRIM(RTRIM(IdKatios)) AS IdKatios, LTRIM(RTRIM(BaseDatos)) AS BaseDatos, LTRIM(RTRIM(Empresa)) AS Empresa, LTRIM(RTRIM(IUEmpresa)) AS IUEmpresa FROM Katios WITH(NOLOCK) WHERE ISNULL(Notifica, 0) = 1 FOR XML AUTO"

        ' noError and sError are not checked, so whatever the helper returns goes back to the
        ' caller.
        docRta = SQL.sql_SeleccionRegistrosXMLExplicit(sSQL, noError, sError)

        Return docRta
    End Function

    ''' <summary>
    ''' Returns email and mobile number of the system users holding a role, with NULLs turned into
    ''' empty strings. Users with no Personas row are left out by the inner join.
    ''' </summary>
    Public Function getDatosContactoUsuarioXCargo(sCargo As String) As XmlDocument
        Dim docResp As XmlDocument
        Dim noError As Int64
        Dim sFrom As String
        Dim docDatosUsuarioCargo As New XmlDocument
        Dim SQL As New GSQL(gsConexion)
        Dim sError As String = String.Empty

        'Se consulta si el cargo tiene personas
        sFrom = "SELECT ISNULL(PER.Email, '') Email, ISNULL(PER.Celular, '') Celular FROM UsuariosSistema USU WITH(NOLOCK) "
        sFrom &= "INNER JOIN Personas PER WITH(NOLOCK) ON USU.idKatios = PER.IdKatios AND USU.TDoc = PER.TDoc AND USU.NDoc = PER.NDoc "
        sFrom &= "WHERE USU.idKatios = '" & gsIdKatios & "' AND USU.Cargo = '" & Replace(sCargo, "'", "''") & "' FOR XML AUTO,TYPE"

        docDatosUsuarioCargo = SQL.sql_SeleccionRegistrosXMLTrx(sFrom, noError, sError)

        ' A positive noError gives ERROR 10004 with sError alone, without the number that the
        ' other envelopes in this class prepend.
        If noError > 0 Then
            docResp = New XmlDocument
            docResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
        Else
            docResp = docDatosUsuarioCargo
        End If

        Return docResp
    End Function

    ''' <summary>
    ''' Lists this company's journal rows with IDTRX '0903' whose Ref2 equals the requested state,
    ''' oldest FechaDia first. updEstadoDiarioNotificacion writes Ref2, so a row moves between these
    ''' lists when its state is updated.
    ''' </summary>
    Public Function getTransaccionesNotificacionesDiario(sEstadoNoti As String) As XmlDocument
        Dim docResp As XmlDocument
        Dim noError As Int64
        Dim sFrom As String
        Dim docDiario As New XmlDocument
        Dim SQL As New GSQL(gsConexion)
        Dim sError As String = String.Empty

        sFrom = "SELECT * FROM DIARIO WITH(NOLOCK) WHERE IDKATIOS='" & gsIdKatios & "' AND IDTRX='0903' AND Ref2='" & Replace(sEstadoNoti, "'", "''") & "' ORDER BY FechaDia FOR XML AUTO,TYPE"
        docDiario = SQL.sql_SeleccionRegistrosXMLTrx(sFrom, noError, sError)

        If noError > 0 Then
            docResp = New XmlDocument
            docResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
        Else
            docResp = docDiario
        End If

        Return docResp
    End Function

    ''' <summary>
    ''' The gsIdKatios parameter shadows the class field, so the company comes from the caller and
    ''' is quote-escaped. The connection still comes from the gsConexion field.
    ''' </summary>
    Public Function getCanalNotificacion(gsIdKatios As String, sIdSrv As String) As XmlDocument
        Dim docResp As XmlDocument
        Dim noError As Int64
        Dim sFrom As String
        Dim docCanal As New XmlDocument
        Dim SQL As New GSQL(gsConexion)
        Dim sError As String = String.Empty

        sFrom = "SELECT * FROM CANAL_NOTIFICACIONES WHERE IDSRV = '" & Replace(sIdSrv, "'", "''") & "' AND IDKATIOS = '" & Replace(gsIdKatios, "'", "''") & "' FOR XML AUTO,TYPE"
        docCanal = SQL.sql_SeleccionRegistrosXMLTrx(sFrom, noError, sError)

        If noError > 0 Then
            docResp = New XmlDocument
            docResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
        Else
            docResp = docCanal
        End If

        Return docResp
    End Function

    ''' <summary>
    ''' As in getCanalNotificacion, the parameter shadows gsIdKatios. Rows in the requested state
    ''' are ordered by FECPRG ascending.
    ''' </summary>
    Public Function getNotificaciones(gsIdKatios As String, gsEstado As String) As XmlDocument
        Dim docResp As XmlDocument
        Dim noError As Int64
        Dim sFrom As String
        Dim docNotificaciones As XmlDocument
        Dim SQL As New GSQL(gsConexion)
        Dim sError As String = String.Empty

        sFrom = "SELECT * FROM TBL_NOTIFICACIONES WITH(NOLOCK) WHERE IDKATIOS='" & Replace(gsIdKatios, "'", "''") & "' AND ESTADO = '" & Replace(gsEstado, "'", "''") & "' ORDER BY FECPRG FOR XML AUTO,TYPE"

        docNotificaciones = SQL.sql_SeleccionRegistrosXMLTrx(sFrom, noError, sError)

        If noError > 0 Then
            docResp = New XmlDocument
            docResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>")
        Else
            docResp = docNotificaciones
        End If

        Return docResp
    End Function

#Region "Actualización"

    ''' <summary>
    ''' Sends a notification's new state, send time, attempt number and error flag to
    ''' SP_UPDNotificacion inside its own transaction. It returns Nothing, not an envelope, when no
    ''' transaction command can be created, so callers must test for Nothing.
    ''' </summary>
    Public Function updEstadoNotificacion(sEstado As String, sIdNotificacion As String, dFechaEnvio As Date, iNoIntento As Integer, Optional sDescError As String = "", Optional isError As Boolean = False) As XmlDocument

        Dim acmd As SqlClient.SqlCommand
        Dim param As SqlClient.SqlParameter

        Dim noError As Int64
        Dim sError As String = ""

        Dim docRta As New XmlDocument
        Dim SQL As New GSQL(gsConexion)

        Dim ejecucion As Boolean = False

        acmd = SQL.crearTransaccion(noError, sError)
        If acmd Is Nothing Then
            SQL.closeConnection()
            Return Nothing
        Else
            param = New SqlClient.SqlParameter
            acmd.CommandType = CommandType.StoredProcedure
            acmd.CommandText = "SP_UPDNotificacion"

            param = acmd.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            ' This uses the class field gsIdKatios, unlike getNotificaciones, which takes the
            ' company as an argument.
            param.Value = gsIdKatios
            param = acmd.Parameters.Add("@Estado", SqlDbType.VarChar)
            param.Value = sEstado
            ' A Text parameter accepts long error descriptions, and the default "" is sent when
            ' none is given.
            param = acmd.Parameters.Add("@DescError", SqlDbType.Text)
            param.Value = sDescError
            param = acmd.Parameters.Add("@FecEnv", SqlDbType.DateTime)
            param.Value = dFechaEnvio
            param = acmd.Parameters.Add("@IDNotificacion", SqlDbType.VarChar)
            param.Value = sIdNotificacion
            param = acmd.Parameters.Add("@NoIntento", SqlDbType.Int)
            param.Value = iNoIntento
            param = acmd.Parameters.Add("@isError", SqlDbType.Bit)
            param.Value = isError
            ejecucion = SQL.sql_EjecutarProcedimientoXTransaccion(acmd, noError, sError)

            ' The boolean result picks commit or rollback, and the connection is closed either way
            ' before the envelope is built.
            If ejecucion Then
                acmd.Transaction.Commit()
                SQL.closeConnection()
                docRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                acmd.Transaction.Rollback()
                SQL.closeConnection()
                docRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & noError & sError & "</DESCRIPCION></RESPUESTA>")
            End If

            Return docRta
        End If
    End Function

    ''' <summary>
    ''' Sets Ref2 of one journal row to a new state. Without a command it opens and owns its own
    ''' transaction. With one it runs inside the caller's transaction and leaves commit, rollback
    ''' and closing to the caller.
    ''' </summary>
    Public Function updEstadoDiarioNotificacion(sEstado As String, sIdDiario As String, Optional oCmdEjecutar As SqlClient.SqlCommand = Nothing) As XmlDocument
        Dim docResp As New XmlDocument
        Dim noerror As Long

        Dim serror As String = ""
        Dim SQL As New GSQL(gsConexion)

        Dim lbEjecucion As Boolean = False
        Dim lbEnviarTodo As Boolean = False

        If oCmdEjecutar Is Nothing Then
            oCmdEjecutar = SQL.crearTransaccion(noerror, serror)
            If oCmdEjecutar Is Nothing Then
                SQL.closeConnection()
                Return Nothing
            Else
                ' lbEnviarTodo records that this method owns the transaction, and only then does
                ' it commit or roll back below.
                lbEnviarTodo = True
            End If
        End If

        ' This replaces the text of a command passed in, so a caller reusing that command must set
        ' its own text again. Its parameters are cleared too: the statement has none, and Prepare refuses
        ' a caller's untyped ones (CausacionMX's accrual reuses its command).
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandText = "UPDATE D SET D.Ref2 = '" & Replace(sEstado, "'", "''") & "' FROM Diario D WITH(NOLOCK) WHERE IdDiario = '" & Replace(sIdDiario, "'", "''") & "' AND IdKatios = '" & gsIdKatios & "'"
        ' This uses the overload that takes a command, so the update runs on the command's
        ' connection and transaction.
        lbEjecucion = SQL.SQL_EjecutaSentencia(oCmdEjecutar, noerror, serror)

        If lbEjecucion Then
            If lbEnviarTodo Then
                oCmdEjecutar.Transaction.Commit()
                SQL.closeConnection()
            End If

            docResp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            If lbEnviarTodo Then
                oCmdEjecutar.Transaction.Rollback()
                SQL.closeConnection()
            End If
            ' On failure with a caller's command nothing is rolled back here, and the 10004
            ' envelope tells the caller to decide.
            docResp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & noerror & serror & "</DESCRIPCION></RESPUESTA>")
        End If

        Return docResp
    End Function
#End Region

#End Region
End Class
