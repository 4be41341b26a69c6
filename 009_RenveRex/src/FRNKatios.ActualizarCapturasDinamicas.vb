' Saves a person's dynamic capture values and related records, all keyed by idKatios, document
' type and document number. The XML capture list is applied first: every stored capture row for
' the key is deleted, then each node's Codigo decides whether a row is inserted or updated, one
' concatenated SQL statement at a time. Each optional collection then follows in a fixed order:
' references, accounts, contacts, addresses, contracts with their dynamic captures, and
' international operations. Each item's stored procedure runs in its own transaction from
' oDatos.crearTransaccion and is committed only when regsAfectados is still 0. The single oDatos,
' regsAfectados, strError and _rta are shared across all sections.
Imports PrisaDex
Imports KTSAdministracionESB.Entidades
Imports KTSAdministracionESB.FE
Imports System.Web.Services
Imports System.Web
Imports System.Xml
Imports System
Imports Trace
Imports ElraZo
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports System.Net.Mail


Partial Public Class FRNKatios

#Region "datos aplicando contratos con respaldo"

    ''' <summary>
    ''' Returns the XML held in _rta, which is ERROR 0 on success or ERROR -1 when only the
    ''' international step fails. Other failures return ArmarRtaError code 10003. It returns Nothing
    ''' when a transaction command cannot be created, so callers must handle all three shapes.
    ''' isCapturas must be well-formed XML whose root element's children each carry Codigo and Valor
    ''' attributes.
    ''' </summary>
    Public Function local_ActCDinamicas(idKatios As String, isTDoc As String, isNDoc As String, isCapturas As String, oReferencias As List(Of IReferencias), Nombre As String, Optional oDirecciones As List(Of Direccion) = Nothing, Optional oContratos As List(Of PContrato) = Nothing, Optional oCuentas As List(Of PCuentas) = Nothing, Optional oInternacional As OInternacionales = Nothing, Optional oPContacto As List(Of PContacto) = Nothing) As XmlDocument

        ' This one data-access object serves every statement and transaction in the method.
        ' closeConnection is called on it after each transaction ends and on every early return
        ' that follows a transaction attempt.
        Dim oDatos As New GSQL(gsConexion)
        Dim strSQL As String = ""
        ' Passed by reference into every data call and reused between sections. For stored
        ' procedure calls, any nonzero value left in it is read as failure. For that reason each
        ' section resets it to 0 before calling.
        Dim regsAfectados As Int64
        Dim strError As String = ""
        Dim _rta As New XmlDocument
        ' Used only to build the error responses, always with code "10003".
        Dim oGlobales As RenveRex.Globales = Globales.GetInstance
        Dim result As Boolean
        Dim xDoc As New XmlDocument
        ' If isCapturas is not well-formed XML, an XmlException is thrown here. Nothing has been
        ' deleted yet, and the exception is not caught in this method.
        xDoc.LoadXml(isCapturas)
        ' Default answer. Each successful step reloads this same value, and the international step
        ' can overwrite it with -1.
        _rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        ' Single quotes are doubled because these three values are spliced into quoted SQL
        ' literals below; for example a value with one apostrophe gets two. The stored procedure
        ' calls further down use the unmodified parameters instead.
        Dim idKatiosSql As String = Replace(idKatios, "'", "''")
        Dim tDocSql As String = Replace(isTDoc, "'", "''")
        Dim nDocSql As String = Replace(isNDoc, "'", "''")

        ' All capture rows for this key are removed first, so the XML below becomes the complete
        ' new set. If this delete fails, the method returns error 10003 at once and none of the
        ' other sections run.
        strSQL = "DELETE FROM ValoresCapturasDinamicas WHERE NDocUsuario='" + nDocSql + "' AND TDocUsuario='" + tDocSql + "' AND IdKatios ='" + idKatiosSql + "'"
        If oDatos.SQL_EjecutaSentencia(strSQL, regsAfectados, strError) = True Then
            Dim pLista As XmlNode

            ' The loop reads Attributes on every child node. A comment or text node, or an element
            ' missing Codigo or Valor, therefore raises an exception that this method does not
            ' catch.
            For Each pLista In xDoc.DocumentElement.ChildNodes
                Dim codigo As String
                codigo = String.Empty
                ' Only codes with exactly three underscore-separated parts take this branch. For
                ' example "XDSC_12_3" splits into "XDSC", "12" and "3". A code such as "A_B" has
                ' two parts and falls to the plain insert in the Else branch, keeping its full
                ' text.
                If (pLista.Attributes.GetNamedItem("Codigo").Value.Contains("_") AndAlso pLista.Attributes.GetNamedItem("Codigo").Value.Split("_").Count = 3) Then
                    ' The capture id is rebuilt from the second and third parts. "XDSC_12_3"
                    ' becomes "12_3", which is the IdCaptura shared by the DSC, OBS, V2 and V1
                    ' variants of one capture.
                    codigo = pLista.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(1) & "_" & pLista.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(2)
                    ' The suffix of the first part picks the action, tested in the order DSC, OBS,
                    ' V2, V1. Only DSC inserts a row. The other three update the row with the same
                    ' IdCaptura, so its DSC node must come earlier in the XML or their UPDATE
                    ' matches no row.
                    If (pLista.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(0).EndsWith("DSC")) Then
                        strSQL = "INSERT INTO ValoresCapturasDinamicas (IdKatios,TDocUsuario,NDocUsuario,IdCaptura,Descripcion) VALUES ("
                        strSQL = strSQL & "'" & idKatiosSql & "',"
                        strSQL = strSQL & "'" & tDocSql & "',"
                        strSQL = strSQL & "'" & nDocSql & "',"
                        strSQL = strSQL & "'" & Replace(codigo, "'", "''") & "',"
                        ' The Valor attribute becomes the Descripcion column. Valor, Observacion
                        ' and Valor2 are left for the later OBS, V2 and V1 nodes of the same
                        ' capture.
                        strSQL = strSQL & "'" & Replace(pLista.Attributes.GetNamedItem("Valor").Value, "'", "''") & "')"
                    ElseIf (pLista.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(0).EndsWith("OBS")) Then
                        ' Sets Observacion on the row created by the matching DSC node. For
                        ' example "XOBS_12_3" updates IdCaptura "12_3".
                        strSQL = "UPDATE ValoresCapturasDinamicas SET Observacion='" & Replace(pLista.Attributes.GetNamedItem("Valor").Value, "'", "''") & "' "
                        strSQL = strSQL + "WHERE IdKatios='" & idKatiosSql & "' AND "
                        strSQL = strSQL + "TDocUsuario='" & tDocSql & "' AND "
                        strSQL = strSQL + "NDocUsuario='" & nDocSql & "' AND "
                        strSQL = strSQL + "IdCaptura='" & Replace(codigo, "'", "''") & "'"
                    ElseIf (pLista.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(0).EndsWith("V2")) Then
                        ' Sets Valor2 on the existing row. A first part ending in "V2" is checked
                        ' before "V1", so the two suffixes never collide.
                        strSQL = "UPDATE ValoresCapturasDinamicas SET Valor2='" & Replace(pLista.Attributes.GetNamedItem("Valor").Value, "'", "''") & "' "
                        strSQL = strSQL + "WHERE IdKatios='" & idKatiosSql & "' AND "
                        strSQL = strSQL + "TDocUsuario='" & tDocSql & "' AND "
                        strSQL = strSQL + "NDocUsuario='" & nDocSql & "' AND "
                        strSQL = strSQL + "IdCaptura='" & Replace(codigo, "'", "''") & "'"
                    ElseIf (pLista.Attributes.GetNamedItem("Codigo").Value.Split("_").GetValue(0).EndsWith("V1")) Then
                        ' Sets the main Valor column on the existing row for this capture id.
                        strSQL = "UPDATE ValoresCapturasDinamicas SET Valor='" & Replace(pLista.Attributes.GetNamedItem("Valor").Value, "'", "''") & "' "
                        strSQL = strSQL + "WHERE IdKatios='" & idKatiosSql & "' AND "
                        strSQL = strSQL + "TDocUsuario='" & tDocSql & "' AND "
                        strSQL = strSQL + "NDocUsuario='" & nDocSql & "' AND "
                        strSQL = strSQL + "IdCaptura='" & Replace(codigo, "'", "''") & "'"
                    End If
                Else
                    ' A code without underscores, or with a part count other than three, is stored
                    ' whole as IdCaptura. Its Valor goes straight into the Valor column in a
                    ' single insert.
                    codigo = pLista.Attributes.GetNamedItem("Codigo").Value
                    strSQL = "INSERT INTO ValoresCapturasDinamicas (IdKatios,TDocUsuario,NDocUsuario,IdCaptura,Valor) VALUES ("
                    strSQL = strSQL & "'" & idKatiosSql & "',"
                    strSQL = strSQL & "'" & tDocSql & "',"
                    strSQL = strSQL & "'" & nDocSql & "',"
                    strSQL = strSQL & "'" & Replace(codigo, "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(pLista.Attributes.GetNamedItem("Valor").Value, "'", "''") & "')"
                End If

                ' Each statement runs on its own as soon as it is built. A failure returns error
                ' 10003 from the middle of the loop, and rows already deleted or written by
                ' earlier iterations are not undone here.
                If oDatos.SQL_EjecutaSentencia(strSQL, regsAfectados, strError) = False Then
                    ' The message glues the count to the error text. For example, 0 and "timeout"
                    ' give "0timeout".
                    Return oGlobales.ArmarRtaError("10003", regsAfectados & strError)
                End If

                _rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Next
        Else
            Return oGlobales.ArmarRtaError("10003", regsAfectados & strError)
        End If

        ' References are only processed when the list is supplied. No delete runs first, so each
        ' reference is sent to the procedure as is.
        If Not oReferencias Is Nothing Then
            For Each oReferencia As IReferencias In oReferencias
                ' References with no Parentesco are skipped entirely.
                If Not oReferencia.Parentesco Is Nothing Then
                    ' Reset so that any nonzero count after the procedure call reflects only this
                    ' reference.
                    regsAfectados = 0
                    Dim oComando As SqlClient.SqlCommand
                    Dim prmParameter As New SqlClient.SqlParameter
                    Dim Tabla As XmlDocument
                    ' Every reference gets its own transaction. If no command comes back, the
                    ' method returns Nothing rather than an error document, and references
                    ' committed earlier stay committed.
                    oComando = oDatos.crearTransaccion(regsAfectados, strError)
                    If oComando Is Nothing Then
                        oDatos.closeConnection()
                        Return Nothing
                    End If

                    ' Clears whatever parameters the returned command already has, so only the
                    ' ones added below reach SP_AUReferencia.
                    oComando.Parameters.Clear()
                    oComando.CommandType = CommandType.StoredProcedure
                    oComando.CommandText = "SP_AUReferencia"

                    prmParameter = oComando.Parameters.Add("@idKatios", SqlDbType.VarChar)
                    prmParameter.Value = idKatios

                    prmParameter = oComando.Parameters.Add("@TDoc", SqlDbType.VarChar)
                    prmParameter.Value = isTDoc

                    prmParameter = oComando.Parameters.Add("@NDoc", SqlDbType.VarChar)
                    prmParameter.Value = isNDoc

                    prmParameter = oComando.Parameters.Add("@IdKey", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.IdKey

                    prmParameter = oComando.Parameters.Add("@CelularReferencia", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.CelularReferencia

                    prmParameter = oComando.Parameters.Add("@FechaSolicitud", SqlDbType.Date)
                    ' The request date is the current local time, and the Date type keeps only its
                    ' date part.
                    prmParameter.Value = DateTime.Now

                    prmParameter = oComando.Parameters.Add("@Nombre", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.Nombre

                    prmParameter = oComando.Parameters.Add("@Obsv1", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.Obsv1

                    prmParameter = oComando.Parameters.Add("@Obsv2", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.Obsv2

                    prmParameter = oComando.Parameters.Add("@Telefono", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.Telefono

                    prmParameter = oComando.Parameters.Add("@Direccion", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.Direccion

                    ' The parameter name is spelled as the procedure expects. Changing it to match
                    ' the property name would break the call.
                    prmParameter = oComando.Parameters.Add("@Parentezco", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.Parentesco

                    ' TiempoC is sent as an integer parameter.
                    prmParameter = oComando.Parameters.Add("@TiempoConocer", SqlDbType.Int)
                    prmParameter.Value = oReferencia.TiempoC

                    prmParameter = oComando.Parameters.Add("@Actividad", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.Actividad

                    prmParameter = oComando.Parameters.Add("@Email", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.Email

                    prmParameter = oComando.Parameters.Add("@Ciudad", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.Ciudad

                    prmParameter = oComando.Parameters.Add("@TipoReferencia", SqlDbType.Int)
                    prmParameter.Value = oReferencia.TipoReferencia


                    prmParameter = oComando.Parameters.Add("@HorarioReferenciacion", SqlDbType.VarChar)
                    prmParameter.Value = oReferencia.HorarioReferenciacion

                    Tabla = New XmlDocument
                    ' The procedure runs on the transaction's command. The outcome is judged
                    ' afterwards only by regsAfectados, with strError carrying any message.
                    Tabla = oDatos.sql_SeleccionRegistrosXMLExplicitCO(oComando, regsAfectados, strError)

                    ' A nonzero count rolls back this reference alone and returns 10003. Otherwise
                    ' it commits, and the connection is closed either way before the next
                    ' reference.
                    If regsAfectados <> 0 Then
                        oComando.Transaction.Rollback()
                        oDatos.closeConnection()
                        Return oGlobales.ArmarRtaError("10003", regsAfectados & strError)
                    Else
                        oComando.Transaction.Commit()
                        oDatos.closeConnection()
                        _rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    End If
                End If
            Next
        End If


        'si pasa lo anterior entonces actualizamos las cuentas :)
        If Not oCuentas Is Nothing Then
            For Each oCuenta As PCuentas In oCuentas
                ' Accounts without PCIdBanco are skipped. As with references, no delete precedes
                ' these calls.
                If Not oCuenta.PCIdBanco Is Nothing Then
                    regsAfectados = 0
                    Dim oComando As SqlClient.SqlCommand
                    Dim prmParameter As New SqlClient.SqlParameter
                    Dim Tabla As XmlDocument
                    ' Each account runs in its own transaction. A missing command returns Nothing,
                    ' leaving references and earlier accounts committed.
                    oComando = oDatos.crearTransaccion(regsAfectados, strError)
                    If oComando Is Nothing Then
                        oDatos.closeConnection()
                        Return Nothing
                    End If

                    oComando.Parameters.Clear()
                    oComando.CommandType = CommandType.StoredProcedure
                    oComando.CommandText = "SP_AUPCuentas"

                    prmParameter = oComando.Parameters.Add("@idKatios", SqlDbType.VarChar)
                    prmParameter.Value = idKatios

                    prmParameter = oComando.Parameters.Add("@TDoc", SqlDbType.VarChar)
                    prmParameter.Value = isTDoc

                    prmParameter = oComando.Parameters.Add("@NDoc", SqlDbType.VarChar)
                    prmParameter.Value = isNDoc

                    prmParameter = oComando.Parameters.Add("@PCIdCuenta", SqlDbType.VarChar)
                    prmParameter.Value = oCuenta.PCIdCuenta

                    prmParameter = oComando.Parameters.Add("@PCIdBanco", SqlDbType.VarChar)
                    prmParameter.Value = oCuenta.PCIdBanco

                    prmParameter = oComando.Parameters.Add("@PCNombreBanco", SqlDbType.VarChar)
                    prmParameter.Value = oCuenta.PCNombreBanco

                    prmParameter = oComando.Parameters.Add("@PCTipoCuenta", SqlDbType.Int)
                    prmParameter.Value = oCuenta.PCTipoCuenta

                    prmParameter = oComando.Parameters.Add("@PCNoCuenta", SqlDbType.VarChar)
                    prmParameter.Value = oCuenta.PCNoCuenta

                    prmParameter = oComando.Parameters.Add("@PCDescTipoCuenta", SqlDbType.VarChar)
                    prmParameter.Value = oCuenta.PCDescTipoCuenta

                    prmParameter = oComando.Parameters.Add("@TDocC", SqlDbType.VarChar)
                    prmParameter.Value = oCuenta.tDocumentoTercero

                    prmParameter = oComando.Parameters.Add("@NDocC", SqlDbType.VarChar)
                    prmParameter.Value = oCuenta.nDococumentoTercero

                    ' PRINCIPAL is sent as a bit flag.
                    prmParameter = oComando.Parameters.Add("@Principal", SqlDbType.Bit)
                    prmParameter.Value = oCuenta.PRINCIPAL

                    prmParameter = oComando.Parameters.Add("@Alias", SqlDbType.VarChar)
                    prmParameter.Value = oCuenta.AliasC

                    prmParameter = oComando.Parameters.Add("@Referencia", SqlDbType.VarChar)
                    prmParameter.Value = oCuenta.Referencia

                    ' TiposPago travels as an Xml-typed parameter rather than text.
                    prmParameter = oComando.Parameters.Add("@TipoPago", SqlDbType.Xml)
                    prmParameter.Value = oCuenta.TiposPago

                    Tabla = New XmlDocument
                    Tabla = oDatos.sql_SeleccionRegistrosXMLExplicitCO(oComando, regsAfectados, strError)

                    ' Same rule as for references: any nonzero count means rollback and error
                    ' 10003, and zero means commit.
                    If regsAfectados <> 0 Then
                        oComando.Transaction.Rollback()
                        oDatos.closeConnection()
                        Return oGlobales.ArmarRtaError("10003", regsAfectados & strError)
                    Else
                        oComando.Transaction.Commit()
                        oDatos.closeConnection()
                        _rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                    End If
                End If
            Next
        End If

        ' This Try covers only the contacts section. Exceptions raised in other sections propagate
        ' to the caller without closing the connection here.
        Try

            '***********PContacto...

            If Not oPContacto Is Nothing Then

                ' An empty list leaves stored contacts untouched. A non-empty list replaces them
                ' all, because the delete below runs before any insert.
                If oPContacto.Count > 0 Then
                    strSQL = "DELETE PContacto WHERE TDoc='" & tDocSql & "' AND NDoc='" & nDocSql & "' AND IdKatios='" & idKatiosSql & "'"
                    ' If the delete reports failure, the insert loop is skipped. No error is
                    ' returned, and the method goes on to addresses.
                    result = oDatos.SQL_EjecutaSentencia(strSQL, regsAfectados, strError)

                    If (result) Then

                        For Each PCont As PContacto In oPContacto

                            ' Reset before each contact so the check after the procedure reflects
                            ' only this call.
                            regsAfectados = 0
                            Dim oComando As SqlClient.SqlCommand
                            Dim prmParameter As New SqlClient.SqlParameter
                            Dim Tabla As XmlDocument
                            ' Each contact has its own transaction. Contacts committed before a
                            ' failure stay saved, while the old ones are already gone.
                            oComando = oDatos.crearTransaccion(regsAfectados, strError)
                            If oComando Is Nothing Then
                                oDatos.closeConnection()
                                Return Nothing
                            End If

                            ' Unlike references and accounts, the parameter list is not cleared
                            ' before the parameters are added here.
                            oComando.CommandType = CommandType.StoredProcedure
                            oComando.CommandText = "SP_AUPContacto"

                            prmParameter = oComando.Parameters.Add("@idKatios", SqlDbType.VarChar)
                            prmParameter.Value = idKatios

                            prmParameter = oComando.Parameters.Add("@TDoc", SqlDbType.VarChar)
                            prmParameter.Value = isTDoc

                            prmParameter = oComando.Parameters.Add("@NDoc", SqlDbType.VarChar)
                            prmParameter.Value = isNDoc

                            prmParameter = oComando.Parameters.Add("@Tipo", SqlDbType.VarChar)
                            prmParameter.Value = PCont.Tipo

                            prmParameter = oComando.Parameters.Add("@Nombre", SqlDbType.VarChar)
                            prmParameter.Value = PCont.Nombre

                            prmParameter = oComando.Parameters.Add("@Pais", SqlDbType.VarChar)
                            prmParameter.Value = PCont.Pais

                            prmParameter = oComando.Parameters.Add("@CodArea", SqlDbType.VarChar)
                            prmParameter.Value = PCont.CodArea

                            prmParameter = oComando.Parameters.Add("@Valor", SqlDbType.VarChar)
                            prmParameter.Value = PCont.Valor

                            prmParameter = oComando.Parameters.Add("@Valor2", SqlDbType.VarChar)
                            prmParameter.Value = PCont.Valor2

                            prmParameter = oComando.Parameters.Add("@Principal", SqlDbType.Bit)
                            prmParameter.Value = PCont.Principal

                            ' Both dates come from the contact object as given. The method does
                            ' not stamp them itself.
                            prmParameter = oComando.Parameters.Add("@FechaCreacion", SqlDbType.DateTime)
                            prmParameter.Value = PCont.FechaCreacion

                            prmParameter = oComando.Parameters.Add("@FechaAct", SqlDbType.DateTime)
                            prmParameter.Value = PCont.FechaAct

                            Tabla = New XmlDocument
                            Tabla = oDatos.sql_SeleccionRegistrosXMLExplicitCO(oComando, regsAfectados, strError)

                            ' A nonzero count rolls back this contact and returns 10003 from
                            ' inside the Try.
                            If regsAfectados <> 0 Then
                                oComando.Transaction.Rollback()
                                oDatos.closeConnection()
                                Return oGlobales.ArmarRtaError("10003", regsAfectados & strError)
                            Else
                                oComando.Transaction.Commit()
                                oDatos.closeConnection()
                                _rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                            End If

                        Next
                    End If

                End If

            End If

        Catch ex As Exception
            ' Any exception in the contacts section closes the connection and reports 10003 with
            ' the exception message appended to the current count.
            oDatos.closeConnection()
            Return oGlobales.ArmarRtaError("10003", regsAfectados & ex.Message)
        End Try

        ' Addresses follow the same replace-all rule as contacts: a non-empty list deletes every
        ' stored address for the key first.
        If Not oDirecciones Is Nothing Then
            If oDirecciones.Count > 0 Then

                strSQL = "DELETE PDirecciones WHERE TDOC='" & tDocSql & "' AND NDoc='" & nDocSql & "' AND IDKATIOS='" & idKatiosSql & "'"
                ' A failed delete silently skips the address inserts and moves on to contracts.
                result = oDatos.SQL_EjecutaSentencia(strSQL, regsAfectados, strError)
                If (result) Then

                    For Each PDir As Direccion In oDirecciones
                        regsAfectados = 0
                        ' Addresses with no Linea1 are dropped: they were deleted above and are
                        ' not reinserted.
                        If Not PDir.Linea1 Is Nothing Then

                            Dim oComando As SqlClient.SqlCommand
                            Dim prmParameter As New SqlClient.SqlParameter
                            Dim Tabla As XmlDocument
                            ' Each address runs in its own transaction. A missing command returns
                            ' Nothing, with earlier addresses already committed.
                            oComando = oDatos.crearTransaccion(regsAfectados, strError)
                            If oComando Is Nothing Then
                                oDatos.closeConnection()
                                Return Nothing
                            End If

                            oComando.CommandType = CommandType.StoredProcedure
                            oComando.CommandText = "SP_AUDirecciones"

                            prmParameter = oComando.Parameters.Add("@idKatios", SqlDbType.VarChar)
                            prmParameter.Value = idKatios

                            prmParameter = oComando.Parameters.Add("@TDoc", SqlDbType.VarChar)
                            prmParameter.Value = isTDoc

                            prmParameter = oComando.Parameters.Add("@NDoc", SqlDbType.VarChar)
                            prmParameter.Value = isNDoc

                            prmParameter = oComando.Parameters.Add("@TDIRECCION", SqlDbType.VarChar)
                            ' A missing address type is sent as 0. It travels as a VarChar, so the
                            ' procedure receives the text "0".
                            If Not PDir.Tipo Is Nothing Then
                                prmParameter.Value = PDir.Tipo
                            Else
                                prmParameter.Value = 0
                            End If

                            prmParameter = oComando.Parameters.Add("@LINEA1", SqlDbType.VarChar)
                            prmParameter.Value = PDir.Linea1

                            prmParameter = oComando.Parameters.Add("@LINEA2", SqlDbType.VarChar)
                            prmParameter.Value = PDir.Linea2

                            prmParameter = oComando.Parameters.Add("@CODPAIS", SqlDbType.VarChar)
                            prmParameter.Value = PDir.Pais

                            prmParameter = oComando.Parameters.Add("@CODCIUDAD", SqlDbType.VarChar)
                            prmParameter.Value = PDir.CodCiudad

                            ' DocDane fills the CODDANE parameter.
                            prmParameter = oComando.Parameters.Add("@CODDANE", SqlDbType.VarChar)
                            prmParameter.Value = PDir.DocDane

                            prmParameter = oComando.Parameters.Add("@CODESTADO", SqlDbType.VarChar)
                            prmParameter.Value = PDir.CodEstado

                            prmParameter = oComando.Parameters.Add("@TELEFONO", SqlDbType.VarChar)
                            prmParameter.Value = PDir.Telefono

                            prmParameter = oComando.Parameters.Add("@CONTRATO", SqlDbType.VarChar)
                            prmParameter.Value = PDir.contrato


                            prmParameter = oComando.Parameters.Add("@Barrio", SqlDbType.VarChar)
                            prmParameter.Value = PDir.Barrio

                            Tabla = New XmlDocument
                            Tabla = oDatos.sql_SeleccionRegistrosXMLExplicitCO(oComando, regsAfectados, strError)

                            ' A nonzero count rolls back this address and returns 10003. The
                            ' delete and earlier addresses have already taken effect.
                            If regsAfectados <> 0 Then
                                oComando.Transaction.Rollback()
                                oDatos.closeConnection()
                                Return oGlobales.ArmarRtaError("10003", regsAfectados & strError)
                            Else
                                oComando.Transaction.Commit()
                                oDatos.closeConnection()
                                _rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                            End If

                        End If

                    Next
                End If

            End If
        End If

        ' Contracts also use replace-all: a non-empty list deletes every stored contract for the
        ' key before the procedure calls.
        If Not oContratos Is Nothing Then
            If oContratos.Count > 0 Then
                strSQL = "DELETE PContratos WHERE TDOC='" & tDocSql & "' AND NDoc='" & nDocSql & "' AND IDKATIOS='" & idKatiosSql & "'"
                ' As with addresses, a failed delete skips the contract loop without reporting an
                ' error.
                result = oDatos.SQL_EjecutaSentencia(strSQL, regsAfectados, strError)
                If (result) Then
                    For Each oContrato As PContrato In oContratos
                        regsAfectados = 0
                        Dim oComando As SqlClient.SqlCommand
                        Dim prmParameter As New SqlClient.SqlParameter
                        Dim Tabla As XmlDocument
                        ' One transaction per contract, shared with that contract's dynamic
                        ' captures below.
                        oComando = oDatos.crearTransaccion(regsAfectados, strError)
                        If oComando Is Nothing Then
                            oDatos.closeConnection()
                            Return Nothing
                        End If

                        oComando.CommandType = CommandType.StoredProcedure
                        oComando.CommandText = "SP_AUcontratos"

                        prmParameter = oComando.Parameters.Add("@idKatios", SqlDbType.VarChar)
                        prmParameter.Value = idKatios

                        prmParameter = oComando.Parameters.Add("@TDoc", SqlDbType.VarChar)
                        prmParameter.Value = isTDoc

                        prmParameter = oComando.Parameters.Add("@NDoc", SqlDbType.VarChar)
                        prmParameter.Value = isNDoc

                        prmParameter = oComando.Parameters.Add("@PCmAIL", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.Email

                        ' IdKey is the contract number sent as an integer. The same value links
                        ' the dynamic captures to this contract through IdContrato.
                        prmParameter = oComando.Parameters.Add("@PCNoContrato", SqlDbType.Int)
                        prmParameter.Value = oContrato.IdKey

                        prmParameter = oComando.Parameters.Add("@PCTDocEmpresa", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.DocEmpresa

                        prmParameter = oComando.Parameters.Add("@PCNDocEmpresa", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.NDocEmpresa

                        prmParameter = oComando.Parameters.Add("@PCNombreEmpresa", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.Empresa

                        prmParameter = oComando.Parameters.Add("@PCTipoContrato", SqlDbType.Int)
                        prmParameter.Value = oContrato.TipoContrato

                        prmParameter = oComando.Parameters.Add("@PCCargo", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.Cargo

                        prmParameter = oComando.Parameters.Add("@PCPagaduria", SqlDbType.Int)
                        prmParameter.Value = oContrato.Pagaduria

                        prmParameter = oComando.Parameters.Add("@PCEstado", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.Estado

                        prmParameter = oComando.Parameters.Add("@PCObservacion", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.Observacion

                        ' CDate("12:00AM") has no date part, so it equals the default Date value
                        ' of midnight on 1/1/0001. An unset FechaIngreso therefore leaves the
                        ' parameter off the call entirely instead of sending that date.
                        If oContrato.FechaIngreso <> CDate("12:00AM") Then
                            prmParameter = oComando.Parameters.Add("@PCFechaIngreso", SqlDbType.Date)
                            prmParameter.Value = oContrato.FechaIngreso
                        End If

                        prmParameter = oComando.Parameters.Add("@PCEscalafonNivel1", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.EscalafonNivel1

                        prmParameter = oComando.Parameters.Add("@PCEscalafonNivel2", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.EscalafonNivel2

                        ' Income and deduction totals are sent as Decimal parameters.
                        prmParameter = oComando.Parameters.Add("@PCTotalIngresos", SqlDbType.Decimal)
                        prmParameter.Value = oContrato.TotalIngresos

                        prmParameter = oComando.Parameters.Add("@PCTotalDeducciones", SqlDbType.Decimal)
                        prmParameter.Value = oContrato.TotalDeducciones

                        prmParameter = oComando.Parameters.Add("@PCTipo1", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.Tipo1

                        prmParameter = oComando.Parameters.Add("@PCTipo2", SqlDbType.VarChar)
                        prmParameter.Value = oContrato.Tipo2

                        Tabla = New XmlDocument
                        Tabla = oDatos.sql_SeleccionRegistrosXMLExplicitCO(oComando, regsAfectados, strError)

                        ' If the contract procedure fails, it is rolled back with no captures
                        ' attempted, and error 10003 is returned.
                        If regsAfectados <> 0 Then
                            oComando.Transaction.Rollback()
                            oDatos.closeConnection()
                            Return oGlobales.ArmarRtaError("10003", regsAfectados & strError)
                        Else
                            ' PADCNContrato must not be Nothing, because Count is read on it
                            ' directly. An empty list just commits the contract.
                            If oContrato.PADCNContrato.Count > 0 Then
                                For Each oTipoD As PDinamicasContrato In oContrato.PADCNContrato
                                    ' The same command and transaction are reused for the capture
                                    ' procedure. Its parameters are cleared first so none of the
                                    ' contract parameters remain.
                                    oComando.Parameters.Clear()
                                    oComando.CommandType = CommandType.StoredProcedure
                                    oComando.CommandText = "SP_AUDinamicasContratos"
                                    prmParameter = oComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
                                    prmParameter.Value = idKatios
                                    prmParameter = oComando.Parameters.Add("@IdContrato", SqlDbType.Int)
                                    prmParameter.Value = oContrato.IdKey
                                    prmParameter = oComando.Parameters.Add("@NDoc", SqlDbType.VarChar)
                                    prmParameter.Value = isNDoc
                                    prmParameter = oComando.Parameters.Add("@TDoc", SqlDbType.VarChar)
                                    prmParameter.Value = isTDoc
                                    prmParameter = oComando.Parameters.Add("@IdCaptura", SqlDbType.VarChar)
                                    prmParameter.Value = oTipoD.Codigo
                                    prmParameter = oComando.Parameters.Add("@Valor", SqlDbType.VarChar)
                                    prmParameter.Value = oTipoD.Valor
                                    ' regsAfectados is overwritten by each capture call, so each
                                    ' one is checked on its own result.
                                    Tabla = oDatos.sql_SeleccionRegistrosXMLExplicitCO(oComando, regsAfectados, strError)
                                    ' A failing capture rolls back the whole transaction,
                                    ' including the contract row written above, and returns 10003.
                                    If regsAfectados <> 0 Then
                                        oComando.Transaction.Rollback()
                                        oDatos.closeConnection()
                                        Return oGlobales.ArmarRtaError("10003", regsAfectados & strError)
                                    End If

                                Next

                                ' One commit covers the contract and all its captures, so they are
                                ' saved together or not at all.
                                oComando.Transaction.Commit()
                                oDatos.closeConnection()
                                _rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                            Else
                                oComando.Transaction.Commit()
                                oDatos.closeConnection()
                                _rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
                            End If
                        End If
                    Next
                End If
            End If
        End If

        '*****************************************
        'OTRAS OPERACIONES INTERNACIONAL
        strSQL = "DELETE POInternacionales WHERE TDOC='" & tDocSql & "' AND NDoc='" & nDocSql & "' AND IDKATIOS='" & idKatiosSql & "'"
        ' This delete runs on every call, even when oInternacional is Nothing. Any stored
        ' international record is therefore removed whenever the method gets this far, and the
        ' result of the delete is not checked.
        result = oDatos.SQL_EjecutaSentencia(strSQL, regsAfectados, strError)
        ' Both shared values are cleared so the leftover outcome of the delete does not affect the
        ' check after the procedure.
        regsAfectados = 0

        strError = ""

        ' No record is written back when oInternacional is Nothing, so the delete above leaves the
        ' person with no international data.
        If Not oInternacional Is Nothing Then
            regsAfectados = 0
            Dim oComando As SqlClient.SqlCommand
            Dim prmParameter As New SqlClient.SqlParameter
            Dim Tabla As XmlDocument
            ' A missing command returns Nothing, even though all earlier sections have already
            ' been committed.
            oComando = oDatos.crearTransaccion(regsAfectados, strError)
            If oComando Is Nothing Then
                oDatos.closeConnection()
                Return Nothing
            End If

            oComando.CommandType = CommandType.StoredProcedure
            oComando.CommandText = "SP_AUOInternacionales"


            prmParameter = oComando.Parameters.Add("@idKatios", SqlDbType.VarChar)
            prmParameter.Value = idKatios

            prmParameter = oComando.Parameters.Add("@TDoc", SqlDbType.VarChar)
            prmParameter.Value = isTDoc

            prmParameter = oComando.Parameters.Add("@NDoc", SqlDbType.VarChar)
            prmParameter.Value = isNDoc


            prmParameter = oComando.Parameters.Add("@OInternacionales", SqlDbType.Bit)
            ' Meneja is compared case-insensitively: "si" or "SI" send 1, and any other text sends
            ' 0. A Meneja of Nothing would throw on ToUpper.
            If (oInternacional.Meneja.ToUpper = "SI") Then
                prmParameter.Value = 1
            Else
                prmParameter.Value = 0
            End If

            prmParameter = oComando.Parameters.Add("@Transferencias", SqlDbType.Bit)
            prmParameter.Value = oInternacional.Transferencias


            prmParameter = oComando.Parameters.Add("@Importacion", SqlDbType.Bit)
            prmParameter.Value = oInternacional.Importacion

            prmParameter = oComando.Parameters.Add("@Exportacion", SqlDbType.Bit)
            prmParameter.Value = oInternacional.Exportacion

            prmParameter = oComando.Parameters.Add("@Inversiones", SqlDbType.Bit)
            prmParameter.Value = oInternacional.Inversiones

            prmParameter = oComando.Parameters.Add("@Capital", SqlDbType.Bit)
            prmParameter.Value = oInternacional.Capital

            prmParameter = oComando.Parameters.Add("@Cobranzas", SqlDbType.Bit)
            prmParameter.Value = oInternacional.Cobranzas

            prmParameter = oComando.Parameters.Add("@Giros", SqlDbType.Bit)
            prmParameter.Value = oInternacional.Giros

            prmParameter = oComando.Parameters.Add("@Standby", SqlDbType.Bit)
            prmParameter.Value = oInternacional.Standby

            prmParameter = oComando.Parameters.Add("@Garantias", SqlDbType.Bit)
            ' The property names on the right differ from the parameter names, so a rename must
            ' keep the parameter names unchanged.
            prmParameter.Value = oInternacional.GarantiasBancarias

            prmParameter = oComando.Parameters.Add("@Administra", SqlDbType.Bit)
            prmParameter.Value = oInternacional.AdministraRecursos

            prmParameter = oComando.Parameters.Add("@Ejerce", SqlDbType.Bit)
            prmParameter.Value = oInternacional.EjercePoder

            prmParameter = oComando.Parameters.Add("@Ostenta", SqlDbType.Bit)
            prmParameter.Value = oInternacional.OstentaReconocimiento


            prmParameter = oComando.Parameters.Add("@Entidad", SqlDbType.VarChar)
            prmParameter.Value = oInternacional.Entidad

            prmParameter = oComando.Parameters.Add("@Monto", SqlDbType.Decimal)
            prmParameter.Value = oInternacional.Monto

            prmParameter = oComando.Parameters.Add("@Moneda", SqlDbType.VarChar)
            prmParameter.Value = oInternacional.Moneda

            prmParameter = oComando.Parameters.Add("@IdentificacionP", SqlDbType.VarChar)
            prmParameter.Value = oInternacional.identificacionProducto

            ' The parameter name is used exactly as written, to match the procedure.
            prmParameter = oComando.Parameters.Add("@TiipoP", SqlDbType.VarChar)
            prmParameter.Value = oInternacional.tipoProducto

            prmParameter = oComando.Parameters.Add("@Ciudad", SqlDbType.VarChar)
            prmParameter.Value = oInternacional.Ciudad

            prmParameter = oComando.Parameters.Add("@Pais", SqlDbType.VarChar)
            prmParameter.Value = oInternacional.Pais


            Tabla = New XmlDocument

            Tabla = oDatos.sql_SeleccionRegistrosXMLExplicitCO(oComando, regsAfectados, strError)

            ' Unlike every other section, a failure here does not return ArmarRtaError. It rolls
            ' back, records ERROR -1 in _rta and continues to the final return.
            If regsAfectados <> 0 Then
                oComando.Transaction.Rollback()
                oDatos.closeConnection()
                _rta.LoadXml("<RESPUESTA><ERROR>-1</ERROR></RESPUESTA>")
            Else
                oComando.Transaction.Commit()
                oDatos.closeConnection()
                _rta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            End If
        End If
        ' Reaching this point means every earlier section either succeeded or was skipped. The
        ' response carries ERROR 0, or -1 if only the international step failed.
        Return _rta

    End Function
#End Region

End Class
