' Manages loan records in the database: migrating an existing loan, creating a loan with its
' account, journal entry and accounting, deleting a loan, reading its paying-entity name and
' recording its process state. Entry methods such as migracionPrestamo, prestamos_add and
' deletePrstms open a GSQL transaction with crearTransaccion. They pass the resulting SqlCommand
' to helper methods that run one statement each on that same transaction. Helpers report through
' the ByRef lError and an XML RESPUESTA document holding ERROR 0 on success or 10004 with a
' description. The entry method then commits or rolls back on lError and closes the connection.
' The methods share the class fields gsConexion, gsIdKatios and Idkatios, which select the
' connection and the tenant key placed in every statement.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Security.Cryptography
Imports PrisaDex
Imports IDAutomation.NET
Imports System.Xml.Serialization

Partial Public Class FRNKatios

    ''' <summary>
    ''' Runs the migration steps for one loan inside a single transaction. Only the "ACTUALIZACION"
    ''' branch does any work; "CREACION" and any other sTipo fall through with no statements, so the
    ''' empty transaction is just committed when lError is 0.
    ''' </summary>
    Public Sub migracionPrestamo(ByVal sCtivo As String, ByVal sTipo As String, ByVal sProducto As String, ByRef lError As Long, ByVal dFechaInicial As Date)

        Dim oSQL As GSQL = Nothing
        Dim oCmdEjecutar As SqlCommand = Nothing

        Try

            oSQL = New GSQL(gsConexion)
            Dim sError As String

            ' crearTransaccion returns a command already bound to an open transaction, and every
            ' helper below must receive it so all deletes and updates commit or roll back
            ' together.
            oCmdEjecutar = oSQL.crearTransaccion(lError, sError)  'inicializar el comando con el que se hará la ejecución y el maneo de la transacción

            If oCmdEjecutar Is Nothing Then
                oSQL.closeConnection()
                ' lError is forced to 1 here so the caller sees a failure even if crearTransaccion
                ' left it at 0.
                lError = 1
                Exit Sub
            End If

            Select Case sTipo
                Case "CREACION"

                Case "ACTUALIZACION"
                    ' The order is concepts, then header/detail, then the capital balance
                    ' recomputation, then the optional date. The helpers run one after another
                    ' without checking lError in between; the commit decision below reads lError
                    ' once, after the last step.
                    delete_Conceptos(oCmdEjecutar, lError, sCtivo, sProducto, oSQL)
                    delete_Enc_Detalle(oCmdEjecutar, lError, sCtivo, oSQL)
                    updSaldoCapitalMGR(oCmdEjecutar, lError, sCtivo, oSQL)
                    ' A Date left as Nothing equals Date.MinValue, so callers that pass no initial
                    ' date skip the FechaInicial update entirely.
                    If Not dFechaInicial = Nothing Then
                        updateFechaInicialMGR(oCmdEjecutar, lError, dFechaInicial, sCtivo, oSQL)
                    End If

            End Select

            ' Any nonzero lError rolls back every step of this migration as one unit.
            If lError = 0 Then
                oCmdEjecutar.Transaction.Commit()
                oSQL.closeConnection()
            Else
                oCmdEjecutar.Transaction.Rollback()
                oSQL.closeConnection()
            End If

        Catch ex As Exception
            ' 999 marks an unexpected exception. The rollback and close are each wrapped
            ' separately so a failure in one does not stop the other or escape this handler.
            lError = 999
            Try
                If oCmdEjecutar IsNot Nothing Then oCmdEjecutar.Transaction.Rollback()
            Catch
            End Try
            Try
                If oSQL IsNot Nothing Then oSQL.closeConnection()
            Catch
            End Try
        End Try
    End Sub


    ' ACTUALIZACION Y CREACION DE PRESTAMOS MGR
    Public Sub updateFechaInicialMGR(ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal dFechaInicial As DateTime, ByVal sCtivo As String, ByVal oSQL As GSQL)

        Dim sSQL As String
        Dim lsError As String
        Dim loGlobales As Globales
        Dim oParamCnt As SqlClient.SqlParameter
        Dim sProxyRes As String
        Try
            Dim oDocXML As New XmlDocument
            Dim oDocXML1 As New XmlDocument

            loGlobales = Globales.GetInstance


            oParamCnt = New SqlParameter

            ' The date is written with the invariant culture as year, month and day digits without
            ' separators, a space, then 24-hour time, so the literal does not depend on the
            ' server's regional settings. Single quotes in the key values are doubled, for example
            ' a'b becomes a''b, to keep them inside the SQL string literal. This method filters on
            ' gsIdKatios, while the neighbouring helpers use Idkatios.
            sSQL = " UPDATE Prstms SET FechaInicial ='" & dFechaInicial.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' WHERE Ctivo ='" & Replace(sCtivo, "'", "''") & "' and IdKatios ='" & Replace(gsIdKatios, "'", "''") & "' "

            ' Runs on the caller's transactional command, so the update only persists if
            ' migracionPrestamo later commits.
            lsError = oSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sProxyRes)

            If lError = 0 Then
                oDocXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                ' The description concatenates the numeric lError directly with the escaped driver
                ' message. For example, code 5 and the message x<y give 5x&lt;y.
                oDocXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sProxyRes) & "</DESCRIPCION></RESPUESTA>")
            End If

        Catch ex As Exception

        Finally

        End Try

    End Sub


    ' ACTUALIZACION Y CREACION DE PRESTAMOS MGR
    Public Function delete_Conceptos(ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal sCtivo As String, ByVal sProducto As String, ByVal oSQL As GSQL) As XmlDocument

        Dim sSQL As String
        Dim lsError As String
        Dim oDocXML As New XmlDocument()
        Dim oDocXML1 As New XmlDocument()
        Dim oParamCnt As SqlClient.SqlParameter
        Dim loGlobales As Globales


        loGlobales = Globales.GetInstance

        oParamCnt = New SqlParameter

        Dim sProxyRes As String

        ' Builds a call to SP_DELETECONCEPTOS with three quoted arguments in the order product,
        ' loan key and tenant key, each trimmed and with single quotes doubled.
        sSQL = "SP_DELETECONCEPTOS '" & Replace(Trim(sProducto), "'", "''") & "','" & Replace(Trim(sCtivo), "'", "''") & "','" & Replace(Trim(Idkatios), "'", "''") & "'"

        ' Executes on the shared transaction; lError is set by this call and is what the caller
        ' tests.
        lsError = oSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sProxyRes)

        If lError = 0 Then
            oDocXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oDocXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sProxyRes) & "</DESCRIPCION></RESPUESTA>")
        End If

        ' The returned document only mirrors lError; callers such as migracionPrestamo ignore it
        ' and rely on lError.
        Return oDocXML


    End Function

    ' ACTUALIZACION Y CREACION DE PRESTAMOS MGR
    Public Function delete_Enc_Detalle(ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal sCtivo As String, ByVal oSQL As GSQL) As XmlDocument

        Dim sSQL As String
        Dim lsError As String
        Dim oDocXML As New XmlDocument()
        Dim oDocXML1 As New XmlDocument()
        Dim oParamCnt As SqlClient.SqlParameter
        Dim loGlobales As Globales

        loGlobales = Globales.GetInstance

        oParamCnt = New SqlParameter

        Dim sProxyRes As String

        ' SP_DELETEPRESTAMO's sibling SP_DELENC_DET takes two quoted arguments, loan key then
        ' tenant key, trimmed and quote-doubled.
        sSQL = "SP_DELENC_DET '" & Replace(Trim(sCtivo), "'", "''") & "','" & Replace(Trim(Idkatios), "'", "''") & "'"

        lsError = oSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sProxyRes)

        If lError = 0 Then
            oDocXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oDocXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sProxyRes) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oDocXML


    End Function

    ' ACTUALIZACION Y CREACION DE PRESTAMOS MGR
    Public Function updSaldoCapitalMGR(ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal sCtivo As String, ByVal oSQL As GSQL) As XmlDocument

        Dim sSQL As String
        Dim lsError As String
        Dim oDocXML As New XmlDocument()
        Dim oDocXML1 As New XmlDocument()
        Dim oParamCnt As SqlClient.SqlParameter
        Dim loGlobales As Globales

        loGlobales = Globales.GetInstance

        oParamCnt = New SqlParameter

        Dim sProxyRes As String

        ' SP_UPD_SALDOCAPITALMGR recomputes the balance for the given loan key and tenant. It runs
        ' after the concept and header/detail deletions in migracionPrestamo, inside the same
        ' transaction.
        sSQL = "SP_UPD_SALDOCAPITALMGR '" & Replace(Trim(sCtivo), "'", "''") & "','" & Replace(Trim(Idkatios), "'", "''") & "'"

        lsError = oSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sProxyRes)

        If lError = 0 Then
            oDocXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oDocXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sProxyRes) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oDocXML


    End Function

    ''' <summary>
    ''' Creates a loan end to end. It validates the product configuration and optionally creates the
    ''' account. It then writes a journal entry, inserts the loan, applies accounting, commits, and
    ''' finally registers the cash/process step. prestamo is updated in place, for example with the
    ''' new IdPrestamo. Returns Nothing when no transaction could be opened, otherwise the
    ''' accounting response or a default success document.
    ''' </summary>
    Public Function prestamos_add(ByRef prestamo As PRSTSM, ByRef lError As Long, Optional ByVal sNPagaduria As String = "") As XmlDocument

        Dim lAcumulado As Long
        Dim sError As String
        Dim sParametros As String
        Dim oCuenta As Cuenta
        Dim sCtivoFondo As String
        Dim oCategorias As XmlDocument
        Dim lsError As String
        Dim loGlobales As Globales
        Dim sCodCuenta As String
        Dim sProxyRes As String
        Dim oDocXML As New XmlDocument()
        Dim oDocPrestamo As New XmlDocument()
        Dim oCmdEjecutar As SqlCommand
        Dim oSQL As New GSQL(gsConexion)

        loGlobales = Globales.GetInstance

        Dim oParamCnt As New SqlClient.SqlParameter
        Dim sCategoria, sCodCtivo, sCtivoDiario, sIdDiario, sIdTrx, sTrx As String
        Dim oDocContabilidad, oDocProducto, oDocTrxs, oDocTrxsPPal, oDocDiario As XmlDocument
        Dim oNodoProducto As XmlNode
        Dim oDocParametros As XmlDocument
        Dim oDocPlan As New XmlDocument()
        Dim oDocProceso As XmlDocument

        sTrx = "CREARPRESTAMO"
        oDocProducto = New XmlDocument
        oDocTrxsPPal = New XmlDocument
        oDocTrxs = New XmlDocument
        oDocDiario = New XmlDocument
        Dim oDocRespuesta As New XmlDocument()
        oDocContabilidad = New XmlDocument
        Dim oDocSolicitud As New XmlDocument()
        oDocSolicitud.LoadXml("<SOLICITUD />")

        ' Everything from the account creation to the accounting runs on this one transaction; it
        ' is committed only when both lError and the accumulated difference are 0.
        oCmdEjecutar = oSQL.crearTransaccion(lError, sError)  'inicializar el comando con el que se hará la ejecución y el maneo de la transacción

        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            Return Nothing
        Else
            Try
            oDocProducto = empresa_DProductosxFondo(prestamo.Producto)
            oNodoProducto = oDocProducto.SelectSingleNode("/RESPUESTA/row")
            ' The TrxsPPal node's inner XML is loaded as its own document, so it must contain
            ' exactly one root element; otherwise LoadXml throws and the outer handler rolls back.
            oDocTrxsPPal.LoadXml(oNodoProducto.SelectSingleNode("//TrxsPPal").InnerXml)

            ' The product must define a TRX element for CREARPRESTAMO with a non-blank IDTRX
            ' attribute. Each missing piece raises a distinct exception that rolls back and
            ' rethrows.
            If oDocTrxsPPal.SelectSingleNode("//TRX[@TRX='" & sTrx.Trim.ToUpper & "']") Is Nothing Then
                Throw New Exception("Error: No existe transaccion principal configurada en TrxsPPal")
            End If

            If oDocTrxsPPal.SelectSingleNode("//TRX[@TRX='" & sTrx.Trim.ToUpper & "' and @IDTRX]") Is Nothing Then
                Throw New Exception("Error: No existe IDTRX configurado en TrxsPPal")
            End If

            sIdTrx = oDocTrxsPPal.SelectSingleNode("//TRX[@TRX='" & sTrx.Trim.ToUpper & "']").Attributes.GetNamedItem("IDTRX").Value.Trim

            If sIdTrx.Trim.Equals(String.Empty) Then
                Throw New Exception("Error: IDTRX  es vacio en la configuracion de TrxsPPal")
            End If

            oDocParametros = New XmlDocument
            sCategoria = ""
            oCategorias = New XmlDocument
            oCategorias.LoadXml("<CATEGORIAS></CATEGORIAS>")

            ' sParametros starts as Nothing, and &= treats that as "". sNPagaduria is escaped as
            ' XML text before it is inserted. An empty value gives
            ' <PARAMETROS><PARAMETRO ID='NPAGADURIA'></PARAMETRO></PARAMETROS>.
            sParametros &= "<PARAMETROS>"
            sParametros = sParametros & "<PARAMETRO ID='NPAGADURIA'>" & System.Security.SecurityElement.Escape(sNPagaduria)
            sParametros &= "</PARAMETRO>"
            sParametros &= "</PARAMETROS>"
            oDocParametros.LoadXml(sParametros)

            sCodCuenta = ""
            ' Only the text before the first hyphen is kept, for example 12-A gives 12; a value
            ' with no hyphen is used whole.
            sCtivoFondo = get_CtivoFondo("0804", oCmdEjecutar, -1).Split("-"c)(0)

            sCategoria = getCategoriaParaCuentaPrestamo(prestamo)

            ' When CrearCuenta is 1, a new account is created and its id becomes the loan's
            ' IdPrestamo. The flag is then reset to 0 so a repeated call with the same object does
            ' not create a second account. Formatting FechaCreacion and converting back with CDate
            ' drops its time-of-day.
            If prestamo.CrearCuenta = 1 Then
                oCuenta = New Cuenta(gsConexion, gsIdKatios, sCodCuenta, prestamo.Descripcion.TrimEnd(), sCategoria, prestamo.CapitalSolicitado, CDate(Format(prestamo.FechaCreacion, "yyyy/MM/dd")), prestamo.CapitalSolicitado, prestamo.IdTipoPrestamo, "", Str(prestamo.IdPrestamo), "COPESO", "", prestamo.IdTipoPrestamo, 1, "", "", "", prestamo.TDoc, prestamo.NDoc, True, "", "", sCtivoFondo)
                prestamo.IdPrestamo = CStr(oCuenta.IdCuenta)
                prestamo.CrearCuenta = 0
            End If

            ' The journal entry's reference is TDoc and NDoc joined by a hyphen, both trimmed. The
            ' same reference is passed to the accounting call below.
            oDocDiario = crearTransaccionDiario(sIdTrx, 0, prestamo.TDoc.Trim & "-" & prestamo.NDoc.Trim, prestamo.Descripcion, prestamo.IdPrestamo, String.Empty, String.Empty, oCmdEjecutar, "P", "0", "0", "", "", "", "", "", "")

            ' The journal response must report ERROR 0 and carry IdDiario, CodCtivo and Ctivo
            ' attributes on TRANSACCION. Any missing piece aborts before the loan row is written.
            If oDocDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then
                Throw New Exception("Error creando transaccion en el diario")
            End If

            If oDocDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If oDocDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            If oDocDiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
                Throw New Exception("Error al crear la transaccion")
            End If

            sIdDiario = oDocDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
            sCodCtivo = oDocDiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
            sCtivoDiario = oDocDiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

            prestamo.loParametros = loParametros
            ' CLng on IdDiario throws if the attribute is not numeric; that exception reaches the
            ' outer handler, which rolls back.
            oDocPrestamo = prestamo.addPrestamo(CLng(sIdDiario), oCmdEjecutar, oDocSolicitud, oDocParametros)

            oDocPlan.LoadXml(prestamo.TraerPlanXML(False).OuterXml)

            Try
                ' Copies the DIARIO node from the loan insert response into the plan document. If
                ' the node is absent, ImportNode throws and the exception is swallowed, so the
                ' plan goes to accounting without it.
                oDocPlan.DocumentElement.AppendChild(oDocPlan.ImportNode(oDocPrestamo.SelectSingleNode("DIARIO"), True))
            Catch ex As Exception

            End Try

            oDocTrxs.LoadXml(oNodoProducto.Attributes("Trxs").InnerText)

            ' The product's Trxs list is narrowed to the single CREARPRESTAMO TRX element. When no
            ' such element exists, accounting is skipped and a default success response is
            ' returned.
            If Not oDocTrxs.SelectSingleNode("/TRXS/TRX[@TRX='" & sTrx.Trim.ToUpper & "']") Is Nothing Then
                oDocTrxs.LoadXml(oDocTrxs.SelectSingleNode("/TRXS/TRX[@TRX='" & sTrx.Trim.ToUpper & "']").OuterXml)

                ' When a paying-entity name was supplied, every child of that TRX element is
                ' removed, so AplicarContabilidadTotal receives the TRX element with no entries.
                If sNPagaduria <> "" Then
                    While oDocTrxs.SelectSingleNode("TRX").ChildNodes.Count > 0
                        oDocTrxs.SelectSingleNode("TRX").RemoveChild(oDocTrxs.SelectSingleNode("TRX").FirstChild)
                    End While
                End If

                oDocContabilidad = AplicarContabilidadTotal(oDocTrxs, sTrx, oDocPlan, oCmdEjecutar, lError, 0, prestamo.Descripcion.Trim, CInt("0"), String.Empty, String.Empty, sIdDiario, prestamo.IdPrestamo, prestamo.TDoc.Trim & "-" & prestamo.NDoc.Trim)

                ' Both values go through CDec before CLng so decimal text such as 0.00 converts
                ' without error; non-numeric text throws and rolls back.
                lError = CLng(CDec(oDocContabilidad.SelectSingleNode("RESPUESTA/ERROR").InnerText))
                lAcumulado = CLng(CDec(oDocContabilidad.SelectSingleNode("RESPUESTA/LACUM").InnerText))

                oDocRespuesta.LoadXml(oDocContabilidad.OuterXml)
            Else
                oDocRespuesta.LoadXml("<RESPUESTA><ERROR>00000</ERROR><DESCRIPCION></DESCRIPCION></RESPUESTA>")
            End If

            ' Commit requires both no error and an accumulated difference of 0. In the
            ' skip-accounting branch, lAcumulado keeps its default of 0 and lError keeps the value
            ' it already had.
            If lError = 0 And lAcumulado = 0 Then
                oCmdEjecutar.Transaction.Commit()

                oDocProceso = New XmlDocument
                oDocProceso = empresa_ProcesosV2("TRAMITE")

                ' This call runs after the commit, outside the transaction. The first DESTINO
                ' matching SORIGEN='' in the TRAMITE process supplies TRX, EstDestino and
                ' SubEstadoDes; if none matches, reading Attributes on Nothing throws.
                caja_Admin(Idkatios, "", "", "", Now.Date, "", "", "", oCategorias.OuterXml, prestamo.CapitalSolicitado, prestamo.IdPrestamo, Idkatios, "AEPR", 0, oDocProceso.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes("TRX").Value, "", oDocParametros, Nothing, prestamo.IdPrestamo, oDocProceso.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes("EstDestino").Value, oDocProceso.SelectSingleNode("RESPUESTA/PRO/ESTADO/SUBESTADO/DESTINO[@SORIGEN='']").Attributes("SubEstadoDes").Value, CInt(sIdDiario))
            Else
                oCmdEjecutar.Transaction.Rollback()
            End If
            Catch ex As Exception
                Try
                    ' If the exception came after the commit, for example from caja_Admin,
                    ' Rollback on the completed transaction throws and is ignored, and the
                    ' committed loan remains.
                    oCmdEjecutar.Transaction.Rollback()
                Catch
                End Try
                Try
                    oSQL.closeConnection()
                Catch
                End Try
                ' Rethrowing with a bare Throw keeps the original stack trace for the caller.
                Throw
            End Try

            Try
                oSQL.closeConnection()
                oSQL = Nothing
            Catch ex As Exception

            End Try

            Return oDocRespuesta
        End If

    End Function

#Region "Contabilidad"

#Region "CONSULTAS"
    Public Function get_NombrePagaduria(ByVal isCtivo As String, ByVal isIdKatios As String) As String

        Dim lError As Long
        Dim sSQL As String
        Dim oSQL As New GSQL(gsConexion)
        Dim sProxyRes As String

        sProxyRes = ""

        ' The read uses NOLOCK, so it does not wait on locks held by open transactions and may see
        ' uncommitted rows. Both key values have single quotes doubled.
        sSQL = "select NombrePagaduria from Prstms with(nolock) where idKatios = '" & Replace(isIdKatios, "'", "''") & "' AND ctivo='" & Replace(isCtivo, "'", "''") & "'"

        ' Assigning the function name sets the return value; the connection is closed afterwards
        ' whether or not the select succeeded.
        get_NombrePagaduria = oSQL.sql_SeleccionValor(sSQL, lError, sProxyRes)

        Try
            oSQL.closeConnection()
            oSQL = Nothing
        Catch ex As Exception

        End Try

    End Function
#End Region

#End Region

    '*************************************************************************************************************
    '******************************************---- PRESTAMOS_----*************************************************
    '*************************************************************************************************************
    Public Function deletePrstms(ByVal idCtivo As String, ByVal descripcion As String) As XmlDocument

        ' lError is Decimal here but is passed ByRef to Long parameters; VB converts it in and
        ' copies the result back out after each call.
        Dim lError As Decimal
        Dim oCmdEjecutar As SqlCommand
        Dim oSQL As New GSQL(gsConexion)
        Dim sError As String
        Dim doc As New XmlDocument

        oCmdEjecutar = oSQL.crearTransaccion(lError, sError)  'inicializar el comando con el que se hará la ejecución y el maneo de la transacción

        If oCmdEjecutar Is Nothing Then
            oSQL.closeConnection()
            ' Returns Nothing, not an error document, when no transaction could be opened.
            deletePrstms = Nothing
        Else
            ' Passing True makes delete_prstm run on this transactional command instead of opening
            ' its own connection.
            doc = delete_prstm(oCmdEjecutar, lError, idCtivo, descripcion, True)
            deletePrstms = doc
            ' The transaction is committed when lError is 0 or equals this specific code; any
            ' other value rolls back the deletion.
            If lError = 0 OrElse lError = -707070707 Then
                'aplica commit
                oCmdEjecutar.Transaction.Commit()

            Else
                'aplica rollback
                oCmdEjecutar.Transaction.Rollback()
            End If

            Try
                oSQL.closeConnection()
                oSQL = Nothing
            Catch ex As Exception

            End Try
        End If

    End Function

    ''' <summary>
    ''' Deletes a loan through SP_DELETEPRESTAMO with tenant key, loan key and description in that
    ''' order. With bTransaccion False it runs on its own GSQL connection and closes it. With True
    ''' it runs on the caller's command, leaving commit or rollback to the caller.
    ''' </summary>
    Public Function delete_prstm(ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal sCtivo As String, ByVal sDescripcion As String, Optional ByVal bTransaccion As Boolean = False) As XmlDocument

        Dim sSQL As String
        Dim lsError As String
        Dim oDocXML As New XmlDocument()
        Dim oDocXML1 As New XmlDocument()
        Dim oSQL As New GSQL(gsConexion)
        Dim loGlobales As Globales

        loGlobales = Globales.GetInstance

        Dim oParamCnt As New SqlClient.SqlParameter
        Dim sProxyRes As String

        sSQL = "SP_DELETEPRESTAMO '" & Replace(Trim(gsIdKatios), "'", "''") & "','" & Replace(Trim(sCtivo), "'", "''") & "','" & Replace(Trim(sDescripcion), "'", "''") & "'"
        If Not bTransaccion Then

            ' This overload takes no command, so the statement runs outside any caller
            ' transaction; oCmdEjecutar is ignored on this path.
            lsError = oSQL.SQL_EjecutaSentencia(sSQL, lError, sProxyRes)

        Else
            lsError = oSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sProxyRes)
        End If
        If lError = 0 Then

            If Not bTransaccion Then
                oSQL.closeConnection()
            End If

            oDocXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            If Not bTransaccion Then
                oSQL.closeConnection()
            End If

            oDocXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sProxyRes) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oDocXML

    End Function

    ''' <summary>
    ''' Issues the same SP_DELETEPRESTAMO call as delete_prstm. The only difference is that closing
    ''' the connection is wrapped in a Try and oSQL is cleared afterwards.
    ''' </summary>
    Public Function delete_prstmMGR(ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal sCtivo As String, ByVal sDescripcion As String, Optional ByVal bTransaccion As Boolean = False) As XmlDocument

        Dim sSQL As String
        Dim lsError As String
        Dim oDocXML As New XmlDocument()
        Dim oDocXML1 As New XmlDocument()
        Dim oSQL As New GSQL(gsConexion)
        Dim loGlobales As Globales

        loGlobales = Globales.GetInstance

        Dim oParamCnt As New SqlClient.SqlParameter
        Dim sProxyRes As String

        sSQL = "SP_DELETEPRESTAMO '" & Replace(Trim(gsIdKatios), "'", "''") & "','" & Replace(Trim(sCtivo), "'", "''") & "','" & Replace(Trim(sDescripcion), "'", "''") & "'"
        If Not bTransaccion Then

            lsError = oSQL.SQL_EjecutaSentencia(sSQL, lError, sProxyRes)

        Else
            lsError = oSQL.SQL_EjecutaSentencia(sSQL, oCmdEjecutar, lError, sProxyRes)
        End If
        If lError = 0 Then

            If Not bTransaccion Then
                Try
                    oSQL.closeConnection()
                    oSQL = Nothing
                Catch ex As Exception

                End Try

            End If

            oDocXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            If Not bTransaccion Then
                Try
                    oSQL.closeConnection()
                    oSQL = Nothing
                Catch ex As Exception

                End Try

            End If

            oDocXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sProxyRes) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oDocXML

    End Function

    ''' <summary>
    ''' Adds a TRAMITE process row for a loan through SP_ADDTProcesos on the caller's transactional
    ''' command. Initial and previous states are fixed from Sestado, and the other columns are
    ''' filled with constants.
    ''' </summary>
    Public Function procesos_add(ByVal oCmdEjecutar As SqlCommand, ByRef lError As Long, ByVal Sestado As String, ByVal idPrestamop As String) As XmlDocument

        Dim sidPrestamo As String
        Dim SidProceso As String
        Dim sEstadoProceso As String
        Dim sSubEstado As String
        Dim sTDoc As String
        Dim sNDoc As String

        Dim oDatFechaHoraCreacion As DateTime
        Dim oDatFechaHoraEstado As DateTime
        Dim oDatFechaHoraUsuario As DateTime
        Dim sEnUso As String
        Dim sPrioridad As String
        Dim sEstadoGeneral As String
        Dim sEstadoAnt As String
        Dim sSubEstadoAnt As String
        Dim siDdIAIO As String
        Dim lsError As String
        Dim oDocXML As New XmlDocument()

        Dim stipoProceso As String
        Dim oDocXML1 As New XmlDocument()
        Dim sProxyRes As String

        Dim oSQL As New GSQL(gsConexion)
        Dim loGlobales As Globales

        loGlobales = Globales.GetInstance

        Dim oParamCnt As New SqlClient.SqlParameter

        stipoProceso = "TRAMITE"
        sidPrestamo = idPrestamop
        sSubEstado = ""
        sEstadoProceso = Sestado  '  utilizo el estado que envia dentro del proceso, se esta enviando el estado directamente
        sTDoc = ""
        sNDoc = ""
        oDatFechaHoraCreacion = Now
        oDatFechaHoraEstado = Now
        oDatFechaHoraUsuario = Now
        sEnUso = "0"
        sPrioridad = "3"
        sEstadoGeneral = "PROCESO"
        sEstadoAnt = ""
        sSubEstadoAnt = ""
        siDdIAIO = "0"

        ' Only the trimmed value CREADO gives SubEstado Prenda with no previous state. Any other
        ' value gives Venta, with previous state CREADO and previous SubEstado Prenda. The
        ' untrimmed Sestado is what gets stored.
        If Sestado.Trim = "CREADO" Then
            sSubEstado = "Prenda"
        Else
            sSubEstado = "Venta"
            sEstadoAnt = "CREADO"
            sSubEstadoAnt = "Prenda"
        End If

        ' Switches the shared command to stored-procedure mode and clears its parameters, so any
        ' parameters a caller had added to it are lost.
        oCmdEjecutar.CommandType = Data.CommandType.StoredProcedure
        oCmdEjecutar.Parameters.Clear()

        oCmdEjecutar.CommandText = "SP_ADDTProcesos"

        oParamCnt = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParamCnt.Value = gsIdKatios

        oParamCnt = oCmdEjecutar.Parameters.Add("@IDproceso", SqlDbType.VarChar)
        oParamCnt.Value = stipoProceso

        oParamCnt = oCmdEjecutar.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        oParamCnt.Value = sidPrestamo

        oParamCnt = oCmdEjecutar.Parameters.Add("@Estado", SqlDbType.VarChar)
        oParamCnt.Value = sEstadoProceso

        oParamCnt = oCmdEjecutar.Parameters.Add("@SubEstado", SqlDbType.VarChar)
        oParamCnt.Value = sSubEstado

        oParamCnt = oCmdEjecutar.Parameters.Add("@TDoc", SqlDbType.VarChar)
        oParamCnt.Value = sTDoc

        oParamCnt = oCmdEjecutar.Parameters.Add("@NDoc", SqlDbType.VarChar)
        oParamCnt.Value = sNDoc

        ' SqlDbType.Date carries only the date, so the time part of Now is not sent for these
        ' three timestamps.
        oParamCnt = oCmdEjecutar.Parameters.Add("@FechaHoraCreacion", SqlDbType.Date)
        oParamCnt.Value = oDatFechaHoraCreacion

        oParamCnt = oCmdEjecutar.Parameters.Add("@FechaHoraEstado", SqlDbType.Date)
        oParamCnt.Value = oDatFechaHoraEstado

        oParamCnt = oCmdEjecutar.Parameters.Add("@FechaHoraUsuario", SqlDbType.Date)
        oParamCnt.Value = oDatFechaHoraUsuario

        oParamCnt = oCmdEjecutar.Parameters.Add("@EnUso", SqlDbType.VarChar)
        oParamCnt.Value = sEnUso

        oParamCnt = oCmdEjecutar.Parameters.Add("@Prioridad", SqlDbType.VarChar)
        oParamCnt.Value = sPrioridad

        oParamCnt = oCmdEjecutar.Parameters.Add("@EstadoGeneral", SqlDbType.VarChar)
        oParamCnt.Value = sEstadoGeneral

        oParamCnt = oCmdEjecutar.Parameters.Add("@EstadoAnt", SqlDbType.VarChar)
        oParamCnt.Value = sEstadoAnt

        oParamCnt = oCmdEjecutar.Parameters.Add("@SubEstadoAnt", SqlDbType.VarChar)
        oParamCnt.Value = sSubEstadoAnt

        oParamCnt = oCmdEjecutar.Parameters.Add("@iDdIAIO", SqlDbType.VarChar)
        oParamCnt.Value = siDdIAIO

        ' Runs on the caller's transaction; lError set here is what the caller must test before
        ' committing.
        lsError = oSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, sProxyRes)

        If lError = 0 Then
            oDocXML.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            ' Only the failure path closes this method's GSQL connection before building the 10004
            ' response.
            oSQL.closeConnection()
            oDocXML.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & lError & System.Security.SecurityElement.Escape(sProxyRes) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oDocXML

    End Function

End Class
