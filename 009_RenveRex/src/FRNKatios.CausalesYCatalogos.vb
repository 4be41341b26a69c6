' Reads and writes the causal records kept per process, the state history appended for them and
' their detail values, plus lookups of loan records, countries, DANE codes, activity states and
' verification capture structures. Most methods build SQL text with single quotes doubled through
' Replace and run it through a GSQL instance, while the stored-procedure methods bind VarChar
' parameters on a command obtained from crearComando or crearTransaccion. Write methods answer
' with a RESPUESTA document whose ERROR element is 0 on success or carries the error number and
' text. Both updCausalesxProceso and InsertCausalesxProcesos append a row to
' DetalleCuasalesXProceso, and getCausalesHistorico reads those rows back newest first.
Option Strict Off
Imports System.Xml
Imports PrisaDex

Partial Public Class FRNKatios

    ''' <summary>
    ''' Updates one causal row, then appends a history row, then replaces the causal's detail
    ''' values, in that order; each step runs only if the previous SQL_EjecutaSentencia call
    ''' returned True, and the first failing step decides which error text is returned. Each
    ''' statement is sent in its own call, so a later failure leaves the earlier writes in place.
    ''' </summary>
    Public Function updCausalesxProceso(ByVal IdKatios As String, ByVal oCausal As Causales, ByVal idProceso As String, ByVal tipoProceso As String, ByVal actividad As String) As String
        Dim nError As Long
        Dim sError, sql, sMsgReturn, sMsgError, sCandidato, sSolicitudNNA, sTdoc, sNDoc As String

        Dim sIdEmp As String = getEmpresaBDat()
        Dim objGSQL As GSQL = New GSQL(sIdEmp)

        ' TDocCreo may arrive as two parts joined by "@"; with exactly two parts the second is the
        ' document type written to history, e.g. "X@CC" gives sTdoc "CC". Any other count,
        ' including no "@", uses the whole value for both variables.
        Dim sDoc() As String = oCausal.TDocCreo.Split("@")
        If sDoc.Count = 2 Then
            sSolicitudNNA = oCausal.TDocCreo.Split("@")(0)
            sTdoc = oCausal.TDocCreo.Split("@")(1)
        Else
            sSolicitudNNA = oCausal.TDocCreo
            sTdoc = oCausal.TDocCreo
        End If

        ' Same split for NDocCreo: "X@123" gives sNDoc "123", while "123" alone is used whole.
        Dim sNdocs() As String = oCausal.NDocCreo.Split("@")
        If sNdocs.Count = 2 Then
            sCandidato = oCausal.NDocCreo.Split("@")(0)
            sNDoc = oCausal.NDocCreo.Split("@")(1)
        Else
            sCandidato = oCausal.NDocCreo
            sNDoc = oCausal.NDocCreo
        End If

        ' The two UPDATE forms differ in their match: the SOLICITUDES form matches on CNO,
        ' IDKATIOS, CTIVO and IDPROCESO only; the other also requires ACTIVIDAD and a CPDetalle
        ' equal to the new oCausal.Detalle, so it only touches a row whose detail already has that
        ' value.
        If tipoProceso = "SOLICITUDES" Then

            sql = "UPDATE CausalesXProceso SET CPObservacion='" & Replace(oCausal.Observaciones, "'", "''")
            sql = sql & "',CPDetalle='" & Replace(oCausal.Detalle, "'", "''")
            sql = sql & "',CPNivelEstado='" & Replace(oCausal.NivelEstado, "'", "''")
            sql = sql & "',CPEstado='" & Replace(oCausal.Estado, "'", "''")
            ' The timestamp is written as text in yyyy/MM/dd HH:mm:ss form, e.g. "2020/01/31
            ' 14:05:00", taken from the server clock of this process.
            sql = sql & "',  CPFechaActualizacion='" & Format(Now(), "yyyy/MM/dd HH:mm:ss")
            sql = sql & "'WHERE CNO='" & Replace(oCausal.NoCausal, "'", "''") & "' AND IDKATIOS='" & Replace(IdKatios, "'", "''") & "' and CTIVO='" & Replace(oCausal.ctivo, "'", "''") & "' AND IDPROCESO='" & Replace(tipoProceso, "'", "''") & "'"

        Else
            sql = "UPDATE CausalesXProceso SET CPObservacion='" & Replace(oCausal.Observaciones, "'", "''")
            sql = sql & "',CPDetalle='" & Replace(oCausal.Detalle, "'", "''")
            sql = sql & "',CPNivelEstado='" & Replace(oCausal.NivelEstado, "'", "''")
            sql = sql & "',CPEstado='" & Replace(oCausal.Estado, "'", "''")
            sql = sql & "', IDPROCESO='" & Replace(tipoProceso, "'", "''")
            sql = sql & "', CPFechaActualizacion='" & Format(Now(), "yyyy/MM/dd HH:mm:ss")
            sql = sql & "'WHERE CNO='" & Replace(oCausal.NoCausal, "'", "''") & "' AND IDKATIOS='" & Replace(IdKatios, "'", "''") & "' and CTIVO='" & Replace(oCausal.ctivo, "'", "''") & "' AND CPDetalle='" & Replace(oCausal.Detalle, "'", "''") & "' AND IDPROCESO='" & Replace(tipoProceso, "'", "''") & "' AND ACTIVIDAD='" & Replace(actividad, "'", "''") & "'"
        End If

        If objGSQL.SQL_EjecutaSentencia(sql, nError, sError) Then
            ' NivelEstado decides what goes into the last column of the history row: level 1
            ' stores Detalle, any other level stores Observaciones. Under Option Strict Off the
            ' comparison with 1 converts the value implicitly.
            If oCausal.NivelEstado = 1 Then
                ' The INSERT lists no columns, so the value order must follow the table's column
                ' order: IdKatios, causal number, ctivo, process, document type, document number,
                ' timestamp, upper-cased state and the chosen text.
                sql = "INSERT INTO DetalleCuasalesXProceso VALUES('" & Replace(IdKatios, "'", "''") & "','" & Replace(oCausal.NoCausal, "'", "''") & "','" & Replace(oCausal.ctivo, "'", "''") & "','" & Replace(tipoProceso, "'", "''") & "','" & Replace(sTdoc, "'", "''") & "','" & Replace(sNDoc, "'", "''") & "','" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "','" & Replace(oCausal.Estado.ToUpper, "'", "''") & "','" & Replace(oCausal.Detalle, "'", "''") & "')"

            Else
                sql = "INSERT INTO DetalleCuasalesXProceso VALUES('" & Replace(IdKatios, "'", "''") & "','" & Replace(oCausal.NoCausal, "'", "''") & "','" & Replace(oCausal.ctivo, "'", "''") & "','" & Replace(tipoProceso, "'", "''") & "','" & Replace(sTdoc, "'", "''") & "','" & Replace(sNDoc, "'", "''") & "','" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "','" & Replace(oCausal.Estado.ToUpper, "'", "''") & "','" & Replace(oCausal.Observaciones, "'", "''") & "')"
            End If


            If objGSQL.SQL_EjecutaSentencia(sql, nError, sError) Then
                ' sMsgError is used here as a buffer for the batch of INSERT statements, not as a
                ' message; it has to start empty before the loop appends to it.
                sMsgError = ""

                ' A missing or empty TipoDetalle also yields the TipoDetalle error reply, carrying
                ' whatever nError and sError the last successful call left.
                If Not oCausal.TipoDetalle Is Nothing Then

                    If oCausal.TipoDetalle <> "" Then

                        ' Borra todos los tipo detalle asociados a este Causal
                        objGSQL.SQL_EjecutaSentencia("DELETE CAUSALESXPROCESODETALLE WHERE IdKatios = '" & Replace(IdKatios, "'", "''") & "' AND Causal = '" & Replace(oCausal.NoCausal, "'", "''") & "' AND Solicitud = '" & Replace(oCausal.ctivo, "'", "''") & "'", nError, sError)
                        'Recupear la variable que trae los Tipo Detalle
                        Dim det() As String = oCausal.TipoDetalle.Split(";")
                        ' TipoDetalle is a ";"-separated list; "A;B" yields two INSERT statements,
                        ' each ending in ";", sent together as one batch. An empty element between
                        ' separators still produces a row with an empty Valor.
                        For Each elem As String In det
                            'insert into del id de causal y de tipo detalle en la tabla 
                            sMsgError &= "INSERT INTO CAUSALESXPROCESODETALLE (IdKatios, Causal, Solicitud, Valor) VALUES ('" & Replace(IdKatios, "'", "''") & "', '" & Replace(oCausal.NoCausal, "'", "''") & "', '" & Replace(oCausal.ctivo, "'", "''") & "', '" & Replace(elem, "'", "''") & "');"
                        Next
                        ' The DELETE above runs before this batch and its result is not checked,
                        ' so the previous detail values are removed whether or not the new ones
                        ' are stored.
                        If objGSQL.SQL_EjecutaSentencia(sMsgError, nError, sError) Then
                            'en caso de que vayan error 0 si no 
                            sMsgReturn = "<RESPUESTA><ERROR>0</ERROR></RESPUESTA>"
                        Else
                            ' Error replies put nError followed by a space inside ERROR and
                            ' concatenate sError without escaping it.
                            sMsgReturn = "<RESPUESTA><ERROR>" & nError & " </ERROR><DESCRIPCION>Error al registrar TipoDetalle: " & sError & "</DESCRIPCION></RESPUESTA>"
                        End If

                    Else
                        sMsgReturn = "<RESPUESTA><ERROR>" & nError & " </ERROR><DESCRIPCION>Error al registrar TipoDetalle: " & sError & "</DESCRIPCION></RESPUESTA>"
                    End If


                Else
                    sMsgReturn = "<RESPUESTA><ERROR>" & nError & " </ERROR><DESCRIPCION>Error al registrar TipoDetalle: " & sError & "</DESCRIPCION></RESPUESTA>"
                End If


            Else
                sMsgReturn = "<RESPUESTA><ERROR>" & nError & " </ERROR><DESCRIPCION>Error al registrar Detalle Causal por Proceso: " & sError & "</DESCRIPCION></RESPUESTA>"

            End If
        Else
            sMsgReturn = "<RESPUESTA><ERROR>" & nError & " </ERROR><DESCRIPCION>Error al modificar Causal por Proceso: " & sError & "</DESCRIPCION></RESPUESTA>"
        End If

        ' Assigning to the function name sets the return value; every branch above assigns
        ' sMsgReturn before reaching here.
        updCausalesxProceso = sMsgReturn
    End Function

    ''' <summary>
    ''' Creates a causal row for a process and its first history row. Unlike the update, TDocCreo
    ''' and NDocCreo are stored whole here, without splitting on "@".
    ''' </summary>
    Public Function InsertCausalesxProcesos(ByVal IdKatios As String, ByVal oCausal As Causales, ByVal ctivo As String, ByVal tipoProceso As String, ByVal actividad As String) As String
        Dim nError As Long
        Dim sql, sError, sMsgReturn As String

        Dim sIdEmp As String = getEmpresaBDat()

        Dim objGSQL As GSQL = New GSQL(sIdEmp)

        ' Positional VALUES list; the tenth column is written as NULL, and FechaC is stored as
        ' given while the history row below takes the current time.
        sql = "INSERT INTO CausalesXProceso VALUES('" & Replace(IdKatios, "'", "''") & "','" & Replace(oCausal.NoCausal, "'", "''") & "','" & Replace(ctivo, "'", "''") & "','" & Replace(oCausal.Observaciones, "'", "''") & "','" & Replace(oCausal.Estado.ToUpper, "'", "''") & "','" & Replace(oCausal.NivelEstado, "'", "''") & "','" & Replace(oCausal.TDocCreo, "'", "''") & "','" & Replace(oCausal.NDocCreo, "'", "''") & "','" & Replace(oCausal.FechaC, "'", "''") & "',NULL,'" & Replace(tipoProceso, "'", "''") & "','" & Replace(oCausal.Detalle, "'", "''") & "','" & Replace(actividad, "'", "''") & "')"

        If objGSQL.SQL_EjecutaSentencia(sql, nError, sError) Then
            ' Runs only after the causal row is stored; if this insert fails, the causal row stays
            ' without its history entry.
            sql = "INSERT INTO DetalleCuasalesXProceso VALUES('" & Replace(IdKatios, "'", "''") & "','" & Replace(oCausal.NoCausal, "'", "''") & "','" & Replace(ctivo, "'", "''") & "','" & Replace(tipoProceso, "'", "''") & "','" & Replace(oCausal.TDocCreo, "'", "''") & "','" & Replace(oCausal.NDocCreo, "'", "''") & "','" & Format(Now(), "yyyy/MM/dd HH:mm:ss") & "','" & Replace(oCausal.Estado.ToUpper, "'", "''") & "','" & Replace(oCausal.Detalle, "'", "''") & "')"

            If objGSQL.SQL_EjecutaSentencia(sql, nError, sError) Then

                ' Both failure branches return the same reply shape, with no prefix telling which
                ' of the two inserts failed.
                sMsgReturn = "<RESPUESTA><ERROR>0</ERROR></RESPUESTA>"

            Else
                sMsgReturn = "<RESPUESTA><ERROR>" & nError & " </ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>"
            End If
        Else
            sMsgReturn = "<RESPUESTA><ERROR>" & nError & " </ERROR><DESCRIPCION>" & sError & "</DESCRIPCION></RESPUESTA>"
        End If

        InsertCausalesxProcesos = sMsgReturn
    End Function

    ''' <summary>
    ''' Returns the state history of one causal as an XML string. The LEFT JOIN to Personas on
    ''' company, document type and number keeps history rows with no matching person, and ISNULL
    ''' turns their name into an empty string.
    ''' </summary>
    Public Function getCausalesHistorico(ByVal sIdKatios As String, ByVal sCtivo As String, ByVal sIdCausal As String) As String
        Dim nError As Long
        Dim sql, sError, sMsgReturn As String

        Dim sIdEmp As String = getEmpresaBDat()

        Dim objGSQL As GSQL = New GSQL(sIdEmp)

        ' FOR XML RAW('CXP') turns each history row into a CXP element with the columns as
        ' attributes, ordered by CPFecha newest first.
        sql = "SELECT cxp.IDProceso, ISNULL(per.Nombres,'') AS NomUsu, cxp.CPFecha, cxp.CPEstado, cxp.CPDescripcion " &
              "FROM DetalleCuasalesXProceso cxp WITH(NOLOCK) " &
              "LEFT JOIN Personas per WITH(NOLOCK) ON per.IdKatios = cxp.IdKatios AND per.TDoc = cxp.TDocCreo AND per.NDoc = cxp.NDocCreo " &
              "WHERE cxp.IdKatios = '" & Replace(sIdKatios, "'", "''") & "' " &
                "AND cxp.CNo = '" & Replace(sIdCausal, "'", "''") & "' " &
                "AND cxp.Ctivo = '" & Replace(sCtivo, "'", "''") & "' " &
              " ORDER BY cxp.CPFecha  DESC FOR XML RAW('CXP'), TYPE  "

        ' No error check is made here; the OuterXml of whatever the query returns is passed back.
        sMsgReturn = objGSQL.sql_SeleccionRegistrosXML(sql, nError, sError).OuterXml

        getCausalesHistorico = sMsgReturn
    End Function

    ''' <summary>
    ''' Runs SP_GetCausalesXPrestamo and returns its XML as a string. If no command can be created,
    ''' the connection is closed and Nothing is returned, so callers must handle a null result.
    ''' </summary>
    Public Function getCausalesxPrestamo(ByVal IdKatios As String, ByVal idPrestamo As String, Optional ByVal sTipoEjecucion As String = "") As String
        Dim nError As Long
        Dim sError As String
        Dim objGSQL As New GSQL(gsConexion)
        Dim cmdTransaccionFNZ As SqlClient.SqlCommand
        Dim prmParameter As New SqlClient.SqlParameter
        Dim xmlCargue As New XmlDocument
        Dim xmlContratoValidar As New XmlDocument
        Dim tMensajeError As String = String.Empty
        Dim xmlRespuesta As XmlDocument

        cmdTransaccionFNZ = objGSQL.crearComando(nError, tMensajeError)
        If cmdTransaccionFNZ Is Nothing Then
            objGSQL.closeConnection()
            Return Nothing
        End If

        With cmdTransaccionFNZ
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GetCausalesXPrestamo"
            ' @IdKatios is filled from the shared gsIdKatios value, not from the IdKatios
            ' argument.
            prmParameter = .Parameters.Add("@IdKatios", SqlDbType.VarChar)
            prmParameter.Value = gsIdKatios
            prmParameter = .Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
            prmParameter.Value = idPrestamo
            ' When the optional argument is omitted, @TipoEjecucion is sent as an empty string.
            prmParameter = .Parameters.Add("@TipoEjecucion", SqlDbType.VarChar)
            prmParameter.Value = sTipoEjecucion
            xmlRespuesta = New XmlDocument
            xmlRespuesta = objGSQL.sql_SeleccionRegistrosXMLExplicit(cmdTransaccionFNZ, nError, tMensajeError, True)

            ' The message is escaped into the XML. This method reports error 1, while getCausales
            ' and getCausalesV3 report 1004.
            If (nError <> 0) Then
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(tMensajeError) & "</DESCRIPCION></RESPUESTA>")
            End If

            Return xmlRespuesta.OuterXml
        End With
    End Function


    ''' <summary>
    ''' Same flow as getCausalesxPrestamo, but calls SP_GetCausalesV3 with a product code.
    ''' </summary>
    Public Function getCausalesV3(ByVal IdKatios As String, ByVal sProducto As String) As String
        Dim nError As Long
        Dim sError As String
        Dim objGSQL As New GSQL(gsConexion)
        Dim cmdTransaccionFNZ As SqlClient.SqlCommand
        Dim prmParameter As New SqlClient.SqlParameter
        Dim xmlCargue As New XmlDocument
        Dim xmlContratoValidar As New XmlDocument
        Dim tMensajeError As String = String.Empty
        Dim xmlRespuesta As XmlDocument

        cmdTransaccionFNZ = objGSQL.crearComando(nError, tMensajeError)
        If cmdTransaccionFNZ Is Nothing Then
            objGSQL.closeConnection()
            Return Nothing
        End If

        With cmdTransaccionFNZ
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GetCausalesV3"
            prmParameter = .Parameters.Add("@IdKatios", SqlDbType.VarChar)
            ' As above, the company parameter comes from gsIdKatios.
            prmParameter.Value = gsIdKatios
            prmParameter = .Parameters.Add("@Producto", SqlDbType.VarChar)
            prmParameter.Value = sProducto
            xmlRespuesta = New XmlDocument
            xmlRespuesta = objGSQL.sql_SeleccionRegistrosXMLExplicit(cmdTransaccionFNZ, nError, tMensajeError, True)

            If (nError <> 0) Then
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(tMensajeError) & "</DESCRIPCION></RESPUESTA>")
            End If

            Return xmlRespuesta.OuterXml
        End With

    End Function


    ''' <summary>
    ''' Same flow as getCausalesV3 against SP_GetCausales; on error the returned XML carries ERROR
    ''' 1004 and the escaped message.
    ''' </summary>
    Public Function getCausales(ByVal IdKatios As String, ByVal sProducto As String) As String
        Dim nError As Long
        Dim sError As String
        Dim objGSQL As New GSQL(gsConexion)
        Dim cmdTransaccionFNZ As SqlClient.SqlCommand
        Dim prmParameter As New SqlClient.SqlParameter
        Dim xmlCargue As New XmlDocument
        Dim xmlContratoValidar As New XmlDocument
        Dim tMensajeError As String = String.Empty
        Dim xmlRespuesta As XmlDocument

        cmdTransaccionFNZ = objGSQL.crearComando(nError, tMensajeError)
        If cmdTransaccionFNZ Is Nothing Then
            objGSQL.closeConnection()
            Return Nothing
        End If

        With cmdTransaccionFNZ
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_GetCausales"
            prmParameter = .Parameters.Add("@IdKatios", SqlDbType.VarChar)
            prmParameter.Value = gsIdKatios
            prmParameter = .Parameters.Add("@Producto", SqlDbType.VarChar)
            prmParameter.Value = sProducto
            xmlRespuesta = New XmlDocument
            xmlRespuesta = objGSQL.sql_SeleccionRegistrosXMLExplicit(cmdTransaccionFNZ, nError, tMensajeError, True)

            If (nError <> 0) Then
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>1004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(tMensajeError) & "</DESCRIPCION></RESPUESTA>")
            End If

            Return xmlRespuesta.OuterXml
        End With

    End Function

    ''' <summary>
    ''' Looks up the allowed causal list for a state transition in TMatrizProceso. Estado and
    ''' SubEstado match the origin columns, EstadoAnt and SubEstadoAnt the destination columns.
    ''' </summary>
    Public Function getCausalesXEstado(ByVal IdKatios As String, ByVal Estado As String, ByVal SubEstado As String, ByVal EstadoAnt As String, ByVal SubEstadoAnt As String) As XmlDocument
        Dim nError As Long
        Dim sError As String
        Dim xCausal As New XmlDocument

        Dim sIdEmp As String = getEmpresaBDat()

        Dim objGSQL As GSQL = New GSQL(sIdEmp)

        ' ISNULL turns a null codXsl or CausalObls into an empty string, so those attributes
        ' always appear in the FOR XML AUTO output.
        Dim sql = "SELECT ListaCausales, isnull(codXsl,'')as codXsl, isnull(CausalObls,'')as CausalObls FROM TMatrizProceso WHERE IDKatios = '" & Replace(IdKatios, "'", "''") & "' AND EstOrigen = '" & Replace(Estado, "'", "''") & "' AND SubEstadoOri = '" & Replace(SubEstado, "'", "''") & "' AND EstDestino = '" & Replace(EstadoAnt, "'", "''") & "' AND SubEstadoDes = '" & Replace(SubEstadoAnt, "'", "''") & "' for xml auto"

        xCausal = objGSQL.sql_SeleccionRegistrosXMLExplicit(sql, nError, sError)

        getCausalesXEstado = xCausal
    End Function

    ''' <summary>
    ''' Returns the PRSTMS rows of one person, identified by document number and type, as XML.
    ''' </summary>
    Public Function getprestamosxpersona(ByVal ndoc As String, ByVal tdoc As String) As XmlDocument
        Dim nError As Long
        Dim sError As String
        Dim xPres As New XmlDocument
        Dim objGSQL As GSQL = New GSQL(gsConexion)
        Dim objGlobales As Globales = Globales.GetInstance()
        ' The company filter uses the Idkatios member of this class, not a parameter.
        Dim sql As String = "SELECT * FROM PRSTMS WHERE NDOC='" & Replace(ndoc, "'", "''") & "' and TDOC='" & Replace(tdoc, "'", "''") & "' AND IDKATIOS='" & Replace(Idkatios, "'", "''") & "' FOR XML AUTO, TYPE"
        xPres = objGSQL.sql_SeleccionRegistrosXML(sql, nError, sError)
        getprestamosxpersona = xPres
    End Function

    ''' <summary>
    ''' Loads every TPaises row into a DataSet. FOR XML RAW names each row element "row", so ReadXml
    ''' infers a table with that name and one column per attribute.
    ''' </summary>
    Public Function get_Paises() As DataSet
        Dim objGSQL As GSQL = New GSQL(gsConexion)
        Dim objGlobales As Globales = Globales.GetInstance()
        Dim dsPaises As New DataSet
        Dim xPaises As New XmlDocument
        Dim xPaisesOfi As New XmlDocument
        Dim xmlReader As XmlTextReader
        Dim nError As Long
        Dim sError As String

        Dim sql As String = "Select * from TPaises for xml RAW, type"

        xPaisesOfi = objGSQL.sql_SeleccionRegistrosXML(sql, nError, sError)
        dsPaises = New DataSet()
        ' The XML text is reread through an XmlTextReader because DataSet.ReadXml takes a reader
        ' or stream, not an XmlDocument.
        xmlReader = New XmlTextReader(New System.IO.StringReader(xPaisesOfi.OuterXml))
        dsPaises.ReadXml(xmlReader)
        get_Paises = dsPaises


    End Function

    ''' <summary>
    ''' Returns the DANE codes for a country and, optionally, a department from SP_GETCodigosDane.
    ''' The call runs inside a transaction from crearTransaccion: it is committed when nError is 0
    ''' and rolled back otherwise, and the connection is closed in both cases.
    ''' </summary>
    Public Function get_CodigosDane(ByVal sPais As String, Optional ByVal Departamento As String = "") As DataSet

        Dim objGSQL As New GSQL(gsConexion)
        Dim cmdTransaccionFNZ As SqlClient.SqlCommand
        Dim prmParameter As New SqlClient.SqlParameter
        Dim dsCodigosDane As New DataSet
        Dim sError As String
        Dim nError As Long

        cmdTransaccionFNZ = objGSQL.crearTransaccion(nError, sError)
        If cmdTransaccionFNZ Is Nothing Then
            objGSQL.closeConnection()
            Return Nothing
        End If

        cmdTransaccionFNZ.CommandType = CommandType.StoredProcedure
        cmdTransaccionFNZ.CommandText = "SP_GETCodigosDane"
        prmParameter = cmdTransaccionFNZ.Parameters.Add("@Departamento", SqlDbType.VarChar)
        ' An omitted department is sent as an empty string, not as a database null.
        prmParameter.Value = Departamento
        prmParameter = cmdTransaccionFNZ.Parameters.Add("@Pais", SqlDbType.VarChar)
        prmParameter.Value = sPais

        dsCodigosDane = objGSQL.sql_SeleccionRegistrosDataSet(cmdTransaccionFNZ, nError, sError)

        If nError = 0 Then
            cmdTransaccionFNZ.Transaction.Commit()
            objGSQL.closeConnection()
        Else
            cmdTransaccionFNZ.Transaction.Rollback()
            objGSQL.closeConnection()
        End If
        ' The DataSet is returned whether or not the procedure succeeded; callers that need to
        ' detect failure cannot rely on the result being Nothing.
        get_CodigosDane = dsCodigosDane
    End Function

    ''' <summary>
    ''' Lists the states defined per activity for a company. With validaActividad True only the
    ''' given activity's rows are returned; with False, every activity's rows for that company. A
    ''' null CedulasPermisos comes back as an empty string.
    ''' </summary>
    Public Function empresa_EstadosPosibles(ByVal isIdKatios As String, ByVal sActividad As String, ByVal validaActividad As Boolean) As XmlDocument
        Dim objGSQL As New GSQL(gsConexion)
        Dim sMsgResult As String = ""
        Dim nError As Long
        Dim sSql As String
        Dim xmlRespuesta As XmlDocument


        If validaActividad Then
            sSql = "select IDProceso,Actividad, Estado,EstadoGeneral,isnull(CedulasPermisos,'') as CedulasPermisos from TEstadosXActividad where actividad = '" & Replace(sActividad, "'", "''") & "' AND idkatios = '" & Replace(isIdKatios, "'", "''") & "' for xml  auto, type"
        Else
            sSql = "select IDProceso,Actividad, Estado,EstadoGeneral, isnull(CedulasPermisos,'') as CedulasPermisos from TEstadosXActividad where idkatios = '" & Replace(isIdKatios, "'", "''") & "' for xml  auto, type"
        End If

        xmlRespuesta = New XmlDocument
        xmlRespuesta = objGSQL.sql_SeleccionRegistrosXML(sSql, nError, sMsgResult)

        empresa_EstadosPosibles = xmlRespuesta

    End Function


    ''' <summary>
    ''' Returns the capture structures and their dynamic fields of type VerificacionT, limited to
    ''' the product of the given request through SolicitudesxFondo, ordered by ESCodigo and then by
    ''' Orden. All three tables are read WITH(NOLOCK).
    ''' </summary>
    Public Function get_EstructurasVTXProd(ByVal idKatios As String, ByVal isSolicitud As String) As XmlDocument

        Dim nError As Long
        Dim sError As String
        Dim sSQL As String
        Dim xResultado As XmlDocument
        Dim objGSQL As New GSQL(gsConexion)

        xResultado = New XmlDocument

        sSQL = "SELECT ESC.*,CDF.* FROM EstructuraXCapturas ESC WITH(NOLOCK) "
        sSQL &= "INNER JOIN CaptDinamicasXFondo CDF WITH(NOLOCK) ON ESC.ESCodigo=CDF.ESCodigo AND ESC.IDKatios=CDF.IdKatios "
        ' The join condition fixes idSolicitud to the given value and matches on Producto, so a
        ' request with no SolicitudesxFondo row yields no structures at all.
        sSQL &= "INNER JOIN SolicitudesxFondo SXF WITH(NOLOCK) ON idSolicitud = '" & Replace(isSolicitud, "'", "''") & "' AND SXF.Producto = CDF.Producto "
        sSQL &= "WHERE CDF.IDKatios='" & Replace(idKatios, "'", "''") & "' AND CDF.Tipo='VerificacionT' "
        sSQL &= "ORDER BY ESC.ESCodigo,CDF.Orden "
        sSQL &= " FOR XML AUTO,TYPE"

        xResultado = objGSQL.sql_SeleccionRegistrosXML(sSQL, nError, sError)

        Return xResultado


    End Function


    ''' <summary>
    ''' Same VerificacionT structures as get_EstructurasVTXProd, but for every product of the
    ''' company and without the NOLOCK hints.
    ''' </summary>
    Public Function get_EstructurasVT(ByVal idKatios As String) As XmlDocument

        Dim nError As Long
        Dim sError As String
        Dim sSQL As String
        Dim xResultado As XmlDocument
        Dim objGSQL As New GSQL(gsConexion)

        xResultado = New XmlDocument

        sSQL = "SELECT ESC.*,CDF.* FROM EstructuraXCapturas ESC"
        sSQL &= " INNER JOIN CaptDinamicasXFondo CDF ON ESC.ESCodigo=CDF.ESCodigo AND ESC.IDKatios=CDF.IdKatios"
        sSQL &= " WHERE CDF.IDKatios='" & Replace(idKatios, "'", "''") & "' AND CDF.Tipo='VerificacionT' ORDER BY ESC.ESCodigo,CDF.Orden "
        sSQL &= " FOR XML AUTO,TYPE"

        xResultado = objGSQL.sql_SeleccionRegistrosXML(sSQL, nError, sError)

        Return xResultado


    End Function

    ''' <summary>
    ''' Calls SP_UDDataProyecto inside a transaction to store a value for one field of a request.
    ''' The reply replaces whatever the procedure returned: ERROR 0 after commit, or ERROR 10004
    ''' after rollback.
    ''' </summary>
    Public Function solicitud_ActualizarValor(ByVal sIdSolicitud As String, ByVal sData As String, ByVal sValor As String) As XmlDocument
        Dim nError As Long
        Dim sError As String
        Dim sSQL, sValorEdit As String
        Dim objGSQL As New GSQL(gsConexion)
        Dim objGlobales As Globales = Globales.GetInstance()
        Dim cmdTransaccionFNZ As SqlClient.SqlCommand
        Dim prmParameter As New SqlClient.SqlParameter
        Dim xmlCargue As New XmlDocument
        Dim xmlResultado As New XmlDocument
        Dim tMensajeError As String = String.Empty

        sValorEdit = ""
        Try
            ' Only the text before the first "-" is stored, e.g. "123-Texto" gives "123"; a value
            ' without "-" is kept whole. A null sValor throws here, the exception is swallowed and
            ' an empty string is sent.
            sValorEdit = sValor.Split("-").GetValue(0)
        Catch ex As Exception

        End Try

        cmdTransaccionFNZ = objGSQL.crearTransaccion(nError, tMensajeError)
        If cmdTransaccionFNZ Is Nothing Then
            objGSQL.closeConnection()
            Return Nothing
        End If

        With cmdTransaccionFNZ
            .CommandType = CommandType.StoredProcedure
            .CommandText = "SP_UDDataProyecto"
            prmParameter = .Parameters.Add("@IdKatios", SqlDbType.VarChar)
            ' The company is taken from this instance's Idkatios, not passed by the caller.
            prmParameter.Value = Me.Idkatios
            prmParameter = .Parameters.Add("@IdSolicitud", SqlDbType.VarChar)
            prmParameter.Value = sIdSolicitud
            prmParameter = .Parameters.Add("@Data", SqlDbType.VarChar)
            prmParameter.Value = sData
            prmParameter = .Parameters.Add("@Valor", SqlDbType.VarChar)
            prmParameter.Value = sValorEdit
            xmlResultado = objGSQL.sql_SeleccionRegistrosXMLExplicit(cmdTransaccionFNZ, nError, tMensajeError, True)
            If nError = 0 Then
                cmdTransaccionFNZ.Transaction.Commit()
                objGSQL.closeConnection()
                xmlResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                cmdTransaccionFNZ.Transaction.Rollback()
                objGSQL.closeConnection()
                ' The description joins the error number and message with no separator, e.g.
                ' nError 547 and message "X" give "547X", escaped for XML.
                xmlResultado.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(nError & tMensajeError) & "</DESCRIPCION></RESPUESTA>")
            End If
        End With

        Return xmlResultado

    End Function



    ''' <summary>
    ''' Runs a lookup chosen by tipo; d1 and d2 carry the arguments of the chosen case.
    ''' </summary>
    Public Function consultasProfile(ByVal idKatios As String, ByVal tipo As String, Optional ByVal d1 As String = "", Optional ByVal d2 As String = "", Optional ByVal d3 As String = "") As XmlDocument
        Dim objGSQL As New GSQL(gsConexion)
        Dim nError As Long
        Dim sql As String
        Dim xmlRespuesta As XmlDocument
        xmlRespuesta = New XmlDocument
        Dim sError As String
        Select Case tipo
            ' Only the "pagaduria" case assigns sql; d1 is the document type and d2 the document
            ' number of the row read from Pagaduria.
            Case "pagaduria"
                sql = "Select PGContratos  from Pagaduria  where tdoc='" & Replace(d1, "'", "''") & "' and ndoc='" & Replace(d2, "'", "''") & "' for xml auto,type"
        End Select

        xmlRespuesta = objGSQL.sql_SeleccionRegistrosXML(sql, nError, sError)
        Return xmlRespuesta
    End Function

End Class
