' Adds loan and journal persistence to the partial class FRNKatios. The central routine takes a
' confirmation XML and opens one transaction. Inside it, it creates one journal transaction,
' updates the confirmation of each listed loan and stores the whole XML through a stored
' procedure, then commits or rolls back. Only after a commit does it move each confirmed loan to a
' new process state. Most remaining functions are wrappers over a caller-supplied command: they
' clear it, set a procedure name and parameters, run it and turn the error code into a RESPUESTA
' document with ERROR 0 or 10004, leaving commit or rollback to the caller. The two cargo
' functions open and finish their own transaction, and the eight-string prestamosDetalle_add
' builds an INSERT statement as text.
Imports wvetExterno.Empresaswve
Imports System.Xml
Imports System.Xml.XPath
Imports prisaDex.Entidades
Imports System.Web
Imports WE7EncCLV
Imports System.Net.Mail
Imports Trace
Imports System.Data.SqlClient
Imports System.Collections.Generic


Partial Public Class FRNKatios
#Region "Variables Globales"

#End Region

    ''' <summary>
    ''' Expects a root DIARIOS element with NDOCACTIVO and TDOCACTIVO attributes and DIARIO children
    ''' carrying CREDITO, FECHA and IDDIARIO attributes. Returns RESPUESTA with ERROR 0 after a
    ''' commit, or ERROR 10004 after a rollback. Returns Nothing when no transaction can be opened,
    ''' so callers must test for Nothing before reading the result. Any exception inside the Try is
    ''' rethrown after rolling back and closing the connection.
    ''' </summary>
    Function updateXmlConfirmacionDiario(ByVal sXMLConfirmacion As String) As XmlDocument
        Dim xdocRtaProc As New XmlDocument
        Dim xDocRtaTmp As New XmlDocument
        Dim xCmdUpdPrstm As SqlClient.SqlCommand
        Dim oPrestamo As PRSTSM

        Dim goDSQL As New GSQL(gsConexion)
        Dim lRespuesta As Long, lRegistros As Long
        Dim sError As String = "", sRespuesta As String
        Dim sIdprestamo As String, dtValorHasta As Double
        Dim gogsDS As Globales
        Dim gacRootR As SqlClient.SqlParameter
        Dim sValorHasta As String, sFechaValorHasta As String
        Dim sCodigo As String

        Dim dtRtrn1 As Double, dtRtrn2 As Double, sNota As String, dtValFecha As Date
        Dim xdocTmp As New XmlDocument, sEst1 As String, sEst2 As String, sEst3 As String
        Dim sMododepago As String
        Dim sValor As String, sEfectivo As String

        'obtener una instancia de los objectos Globales
        gogsDS = Globales.GetInstance
        Dim sIdCP As String
        Dim sCliente As String
        Dim sDocumento As String
        Dim sDocCliente As String
        Dim sNDocUActivo As String
        Dim sTDocUActivo As String
        Dim sTdocCliente As String
        Dim sNdocCliente As String
        Dim scategoria As String
        Dim sNotaRtodia As String

        'crear nodo para el manejo de parametros
        gacRootR = New SqlClient.SqlParameter
        Dim xcmbDiario As XmlDocument = New XmlDocument
        Dim sIdDiario As String
        Dim sCodConcepto As String
        Dim sConcepto As String
        Dim StipoDIARIO As String
        Dim sNotaCH As String
        ' This code is passed unchanged as the first argument of crearTransaccionDiario; nothing
        ' else in this method reads it.
        sCodigo = "0904"
        lRegistros = 0
        ' Every database step below, including the journal transaction and each loan update, runs
        ' on this one command and its transaction, so a single rollback undoes all of them
        ' together.
        xCmdUpdPrstm = goDSQL.crearTransaccion(lRespuesta, sError)
        If xCmdUpdPrstm Is Nothing Then
            goDSQL.closeConnection()
            Return Nothing
        End If
        ' Loan ids are collected here rather than acted on in the loop, so their state changes can
        ' be applied only once the commit has succeeded.
        Dim lstPrestamosConfirmados As New List(Of String)
        Try
        ' Parsing happens inside the Try, so malformed input XML goes through the same
        ' rollback-and-rethrow path as a database failure.
        xdocRtaProc.LoadXml(sXMLConfirmacion)

        Dim dctividad As XmlNode
        Dim dEstado As XmlNode
        Dim xNotaCheque As XmlNode

        ' A missing DIARIOS root or a missing attribute raises a NullReferenceException here,
        ' which the Catch handles by rolling back and rethrowing.
        sNDocUActivo = xdocRtaProc.SelectSingleNode("DIARIOS").Attributes("NDOCACTIVO").Value
        sTDocUActivo = xdocRtaProc.SelectSingleNode("DIARIOS").Attributes("TDOCACTIVO").Value


        'recorrer el documento XML por cada DIARIO
        xcmbDiario = crearTransaccionDiario(sCodigo, 0, sTDocUActivo & "-" & sNDocUActivo, "Actualización de confirmación", "6901", String.Empty, String.Empty, xCmdUpdPrstm, "P", "0", "0", "", "", "", "", "", "")
        'validar si la respuesta de la creación de la transacción es diferente de 0 
        'y si es diferente de 0 salir de la tranzación 
        If xcmbDiario.SelectSingleNode("//ERROR").InnerText <> "0" Then
            Throw New Exception("Error creando transaccion en el diario")
        End If
        'validar que se halla creado la transaccion con los atributos idDiario y Ctivo
        If xcmbDiario.SelectSingleNode("//TRANSACCION/@IdDiario") Is Nothing Then
            Throw New Exception("Error al crear la transaccion")
        End If
        If xcmbDiario.SelectSingleNode("//TRANSACCION/@CodCtivo") Is Nothing Then
            Throw New Exception("Error al crear la transaccion")
        End If
        If xcmbDiario.SelectSingleNode("//TRANSACCION/@Ctivo") Is Nothing Then
            Throw New Exception("Error al crear la transaccion")
        End If
        sIdDiario = xcmbDiario.SelectSingleNode("//TRANSACCION/@IdDiario").InnerText
        sCodConcepto = xcmbDiario.SelectSingleNode("//TRANSACCION/@CodCtivo").InnerText
        sConcepto = xcmbDiario.SelectSingleNode("//TRANSACCION/@Ctivo").InnerText

        ' With no DIARIO elements the loop adds nothing, so the branch taken below depends on
        ' lRespuesta as crearTransaccion left it.
        For Each dctividad In xdocRtaProc.SelectNodes("DIARIOS/DIARIO")
            sIdprestamo = dctividad.Attributes("CREDITO").Value
            sFechaValorHasta = dctividad.Attributes("FECHA").Value
            sDocumento = dctividad.Attributes("IDDIARIO").Value
            ' Each loan is loaded through the shared command, so its read takes part in the same
            ' transaction as the updates.
            oPrestamo = get_OPrestamo(sIdprestamo, xCmdUpdPrstm, lRespuesta, "2")
            oPrestamo.actualizarConfirmacion(sDocumento, sIdDiario, sFechaValorHasta, xCmdUpdPrstm, lRespuesta)
            ' The state change receives no command, so it does not run on xCmdUpdPrstm and is
            ' applied only after the commit.
            lstPrestamosConfirmados.Add(CStr(oPrestamo.IdPrestamo))
            ' Per-loan result codes are summed rather than kept separately. For example, three
            ' loans that return 0, 0 and 7 leave lRegistros at 7, which sends the batch to the
            ' rollback branch.
            lRegistros = lRegistros + lRespuesta
        Next
        ' Both tests are evaluated. lRespuesta here holds the code of the last loan processed, or
        ' the value from crearTransaccion when the list was empty.
        If lRegistros = 0 And lRespuesta = 0 Then
            ' The shared command still carries the last loan's parameters, so they are cleared
            ' before it is repointed at the confirmation procedure.
            xCmdUpdPrstm.Parameters.Clear()
            xCmdUpdPrstm.CommandType = CommandType.StoredProcedure
            xCmdUpdPrstm.CommandText = "SP_UPDFECHACONFIRMACION"
            gacRootR = xCmdUpdPrstm.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            gacRootR.Value = gsIdKatios
            gacRootR = xCmdUpdPrstm.Parameters.Add("@XConfirmacion", SqlDbType.Text)
            ' The original input string is stored as received; it is not rebuilt from the parsed
            ' document.
            gacRootR.Value = sXMLConfirmacion
            ' Only the numeric code in lRespuesta decides between commit and rollback; the
            ' returned text is not inspected.
            sRespuesta = goDSQL.sql_EjecutarProcedimientoXTransaccion(xCmdUpdPrstm, lRespuesta, sError)

            If lRespuesta = 0 Then
                xCmdUpdPrstm.Transaction.Commit()
                goDSQL.closeConnection()
                xDocRtaTmp.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                xCmdUpdPrstm.Transaction.Rollback()
                goDSQL.closeConnection()
                ' Escape keeps characters such as < and & in the database message from breaking
                ' the response XML. DESCRIPCION is the code followed directly by the message, so
                ' code 50000 with message "x" gives "50000x".
                xDocRtaTmp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lRespuesta & sError) & "</DESCRIPCION></RESPUESTA>")
            End If
        Else
            xCmdUpdPrstm.Transaction.Rollback()
            goDSQL.closeConnection()
            xDocRtaTmp.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lRespuesta & sError) & "</DESCRIPCION></RESPUESTA>")
        End If
        Catch
            ' The guard avoids dereferencing a transaction that is no longer attached to the
            ' command. The bare Throw then rethrows the original exception with its stack trace.
            If xCmdUpdPrstm.Transaction IsNot Nothing Then
                xCmdUpdPrstm.Transaction.Rollback()
            End If
            goDSQL.closeConnection()
            Throw
        End Try

        ' State changes run only after a successful commit and on their own connections. A failure
        ' in any of them cannot undo the confirmation, and an exception from one stops the
        ' remaining loans while the committed data stays in place.
        If xDocRtaTmp.SelectSingleNode("//ERROR").InnerText = "0" Then
            For Each sIdPrestamoConf As String In lstPrestamosConfirmados
                actualizarEstadoMotor4(sIdDiario, sIdPrestamoConf, sNDocUActivo, sTDocUActivo)
            Next
        End If

        Return xDocRtaTmp

    End Function

    ''' <summary>
    ''' Finds the most recent TRAMITE detail row for the loan and, when one exists, asks RNProceso
    ''' to move it to CREADO/MOTOR4. The state the row held before becomes the previous state. When
    ''' no row exists, nothing happens.
    ''' </summary>
    Sub actualizarEstadoMotor4(ByVal idDiario As String, ByVal IdPrestamo As String, ByVal sNDocUActivo As String, ByVal sTDocUActivo As String)
        Dim sTDocPre As String
        Dim sNDocPre As String
        Dim sRespuesta As String
        ' A separate FRNKatios instance, built with this instance's gsIdKatios, runs the query, so
        ' the lookup does not use the confirmation transaction.
        Dim FRNKatios As New RenveRex.FRNKatios(gsIdKatios)
        Dim xDocRtaProc As New XmlDocument
        ' Single quotes in the concatenated values are doubled. TOP 1 with ORDER BY FechaHoraIni
        ' DESC keeps only the newest row, and FOR XML AUTO emits it as an element named after the
        ' alias TD.
        sRespuesta = "SELECT TOP 1* FROM TDetalleProcesos TD WHERE IDKatios='" & Replace(Idkatios, "'", "''") & "' AND " & _
        " IDProceso='TRAMITE' AND Ctivo='" & Replace(IdPrestamo, "'", "''") & "' ORDER BY FechaHoraIni DESC FOR xml auto, type"
        ' The XPath below expects the query result wrapped in a RESPUESTA root with the TD element
        ' directly under it.
        xDocRtaProc = FRNKatios.ejecutarQueryGenerico(sRespuesta, "1", "0")
        ' FOR XML AUTO omits NULL columns, so the row is detected by its TD element and a NULL
        ' column is read as an empty string.
        If xDocRtaProc.SelectSingleNode("RESPUESTA/TD") IsNot Nothing Then
            Dim sSubEstadoPre As String = valorAtributoTD(xDocRtaProc, "RESPUESTA/TD/@SubEstadoPre")
            Dim sEstadoPre As String = valorAtributoTD(xDocRtaProc, "RESPUESTA/TD/@EstadoPre")

            Dim sSubEstado As String = valorAtributoTD(xDocRtaProc, "RESPUESTA/TD/@SubEstado")
            Dim sEstado As String = valorAtributoTD(xDocRtaProc, "RESPUESTA/TD/@Estado")

            Dim TipoProceso As String
            TipoProceso = "PROCESO"
            ' The current state is shifted into the previous-state slots before the new values are
            ' set. For example, a row at Estado A with SubEstado B is passed with EstadoPre A and
            ' SubEstadoPre B, while the new state is CREADO with subestado MOTOR4.
            sSubEstadoPre = sSubEstado
            sEstadoPre = sEstado
            sSubEstado = "MOTOR4"
            sEstado = "CREADO"
            Dim xdocDesembolso As New XmlDocument
            Dim xdocRtaPr As New XmlDocument
            xdocRtaPr.LoadXml("<RESPUESTA></RESPUESTA>")
            Dim oProceso As New RNProceso(Idkatios, sTDocUActivo, sNDocUActivo)
            ' The loan id is passed as the Ctivo of the TRAMITE process and the confirmation
            ' journal id as the diary reference, so the state change is tied to this batch.
            oProceso.cambiarEstado(Idkatios, "TRAMITE", IdPrestamo, sEstado, sSubEstado, sEstadoPre, sSubEstadoPre, TipoProceso, sTDocUActivo, sNDocUActivo, idDiario, False, True, False, "", "", Nothing, "")

        End If
    End Sub

    ''' <summary>
    ''' Returns the node's InnerText, or an empty string when the path matches nothing. A missing
    ''' attribute and an empty one therefore look the same to callers.
    ''' </summary>
    Private Function valorAtributoTD(ByVal xDoc As XmlDocument, ByVal sRuta As String) As String
        Dim xNodo As XmlNode = xDoc.SelectSingleNode(sRuta)
        If xNodo Is Nothing Then
            Return String.Empty
        End If
        Return xNodo.InnerText
    End Function



    ''' <summary>
    ''' Sends the whole header document to SP_UPD_CP_ENC on the caller's command and transaction. It
    ''' is the only wrapper here that catches exceptions: it sets lError to -1 and returns ERROR
    ''' 10004 with DESCRIPCION "-1". It never rolls back, so the caller must decide whether to undo
    ''' the transaction.
    ''' </summary>
    Function prestamoCPagadasDetalle(ByVal xCPEncabezado As XmlDocument, _
                              ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument

        Dim oXmlError As New XmlDocument, xdoc As XmlDocument
        Dim goGSQL As GSQL, gsError As String, gsRespuesta As String
        Dim goDso As Globales


        Dim oParametro As SqlClient.SqlParameter

        Try
            xdoc = New XmlDocument


            goGSQL = New GSQL(gsConexion)
            gsError = ""

            'obtener una instancia de los objectos Globales
            goDso = Globales.GetInstance
            oParametro = New SqlClient.SqlParameter
            ' The command is shared across calls, so parameters left from a previous procedure are
            ' cleared before new ones are added. Otherwise they would be sent along with this
            ' call.
            oCmdEjecutar.Parameters.Clear()
            oCmdEjecutar.CommandType = CommandType.StoredProcedure
            oCmdEjecutar.CommandText = "SP_UPD_CP_ENC"


            oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
            oParametro.Value = gsIdKatios
            oParametro = oCmdEjecutar.Parameters.Add("@XCPENC", SqlDbType.Text)
            ' OuterXml serialises the full document, root element included, so the procedure
            ' receives the same text the caller built.
            oParametro.Value = xCPEncabezado.OuterXml
            gsRespuesta = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, gsError)

            If lError = 0 Then
                oXmlError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Else
                oXmlError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & _
                                  System.Security.SecurityElement.Escape(lError & gsError) & "</DESCRIPCION></RESPUESTA>")
            End If


            Return oXmlError
        Catch ex As Exception
            lError = -1
            oXmlError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & _
                                         lError & "</DESCRIPCION></RESPUESTA>")
            Return oXmlError
        End Try

    End Function

    ''' <summary>
    ''' Adds one loan detail through SP_ADDPRSTMDetalle on the caller's transaction. This overload
    ''' is chosen when a command and a ByRef error code are passed; the public overload further down
    ''' takes eight strings and opens no command of its own.
    ''' </summary>
    Function prestamosDetalle_add(ByVal idTRX As String, ByVal iIdDiario As String, _
                                  ByVal IdPrestamo As String, ByVal sDetalle As String, _
                                  ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, _
                                  Optional ByVal dEncabezado As Decimal = 0) As XmlDocument

        Dim oXmlError As New XmlDocument, xdoc As XmlDocument
        Dim goGSQL As GSQL, gsError As String, gsRespuesta As String
        Dim goDso As Globales


        Dim oParametro As SqlClient.SqlParameter

        xdoc = New XmlDocument


        goGSQL = New GSQL(gsConexion)
        gsError = ""

        'obtener una instancia de los objectos Globales
        goDso = Globales.GetInstance
        oParametro = New SqlClient.SqlParameter
        'inicializo el splPRSTMSDetalle
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDPRSTMDetalle"


        oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        ' The loan, transaction and diary ids arrive as strings but are typed Decimal. Conversion
        ' happens when the command runs, so a non-numeric id fails at execution rather than at
        ' this assignment.
        oParametro = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.Decimal)
        oParametro.Value = IdPrestamo
        oParametro = oCmdEjecutar.Parameters.Add("@IdTRX", SqlDbType.Decimal)
        oParametro.Value = idTRX
        oParametro = oCmdEjecutar.Parameters.Add("@IdDiario", SqlDbType.Decimal)
        oParametro.Value = iIdDiario
        oParametro = oCmdEjecutar.Parameters.Add("@XDetalle", SqlDbType.Text)
        oParametro.Value = sDetalle
        oParametro = oCmdEjecutar.Parameters.Add("@IdEncabezado", SqlDbType.Decimal)
        ' When the optional header id is omitted, 0 is sent as @IdEncabezado.
        oParametro.Value = dEncabezado
        gsRespuesta = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, gsError)

        ' lError is ByRef, so the caller sees the same code that picks ERROR 0 or 10004 here and
        ' can roll back its own transaction on failure.
        If lError = 0 Then
            oXmlError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oXmlError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & _
                              System.Security.SecurityElement.Escape(lError & gsError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlError

    End Function


    ''' <summary>
    ''' Passes an XML movement text to SP_ConceptosXDia on the caller's transaction. It reports the
    ''' result as ERROR 0 or 10004 and leaves commit or rollback to the caller.
    ''' </summary>
    Function AddSaldosConceptosXDia(ByVal sSaldos As String, _
                                       ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument

        Dim oXmlError As New XmlDocument, xdoc As XmlDocument
        Dim goGSQL As GSQL, gsError As String, gsRespuesta As String
        Dim goDso As Globales


        Dim oParametro As SqlClient.SqlParameter

        xdoc = New XmlDocument


        goGSQL = New GSQL(gsConexion)
        gsError = ""

        'obtener una instancia de los objectos Globales
        goDso = Globales.GetInstance
        oParametro = New SqlClient.SqlParameter
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ConceptosXDia"


        oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        oParametro = oCmdEjecutar.Parameters.Add("@XMovimiento", SqlDbType.Text)
        oParametro.Value = sSaldos
        gsRespuesta = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, gsError)

        If lError = 0 Then
            oXmlError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oXmlError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & _
                              System.Security.SecurityElement.Escape(lError & gsError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlError

    End Function

    ''' <summary>
    ''' Same wrapper pattern as the one above, but the movement XML goes to SP_ADDPRSTMSaldosFecha.
    ''' The caller owns the transaction and must act on lError.
    ''' </summary>
    Function prestamosSaldosFecha_add(ByVal sSaldos As String, _
                                       ByVal oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument

        Dim oXmlError As New XmlDocument, xdoc As XmlDocument
        Dim goGSQL As GSQL, gsError As String, gsRespuesta As String
        Dim goDso As Globales


        Dim oParametro As SqlClient.SqlParameter

        xdoc = New XmlDocument


        goGSQL = New GSQL(gsConexion)
        gsError = ""

        'obtener una instancia de los objectos Globales
        goDso = Globales.GetInstance
        oParametro = New SqlClient.SqlParameter
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDPRSTMSaldosFecha"


        oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        oParametro = oCmdEjecutar.Parameters.Add("@XMovimiento", SqlDbType.Text)
        oParametro.Value = sSaldos
        gsRespuesta = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, gsError)

        If lError = 0 Then
            oXmlError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oXmlError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & _
                              System.Security.SecurityElement.Escape(lError & gsError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlError

    End Function
    ''' <summary>
    ''' Stores one concept value for a loan's year and month through SP_ADDReportesPrstms. Year and
    ''' month are sent as text, while the loan id and value are typed Decimal and converted when the
    ''' command runs.
    ''' </summary>
    Function prestamosReporteMes_add(sIdPrestamo As String, sAno As String, sMes As String, sConcepto As String, sValor As String, _
                                     oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument

        Dim oXmlError As New XmlDocument, xdoc As XmlDocument
        Dim goGSQL As GSQL, gsError As String, gsRespuesta As String
        Dim goDso As Globales


        Dim oParametro As SqlClient.SqlParameter

        xdoc = New XmlDocument


        goGSQL = New GSQL(gsConexion)
        gsError = ""

        'obtener una instancia de los objectos Globales
        goDso = Globales.GetInstance
        oParametro = New SqlClient.SqlParameter
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDReportesPrstms"


        ' The parameter names here are upper case, unlike the other wrappers, and are passed to
        ' the procedure exactly as written.
        oParametro = oCmdEjecutar.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        oParametro = oCmdEjecutar.Parameters.Add("@IDPRESTAMO", SqlDbType.Decimal)
        oParametro.Value = sIdPrestamo
        oParametro = oCmdEjecutar.Parameters.Add("@ANO", SqlDbType.VarChar)
        oParametro.Value = sAno
        oParametro = oCmdEjecutar.Parameters.Add("@MES", SqlDbType.VarChar)
        oParametro.Value = sMes
        oParametro = oCmdEjecutar.Parameters.Add("@CONCEPTO", SqlDbType.VarChar)
        oParametro.Value = sConcepto
        oParametro = oCmdEjecutar.Parameters.Add("@VALOR", SqlDbType.Decimal)
        oParametro.Value = sValor
        gsRespuesta = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, gsError)

        If lError = 0 Then
            oXmlError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oXmlError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & _
                              System.Security.SecurityElement.Escape(lError & gsError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlError

    End Function
    ''' <summary>
    ''' Sends movement XML to SP_ADDPRSTMMovimientos. When no process id is given, "-1" is sent and
    ''' converted to the decimal -1 at execution.
    ''' </summary>
    Function prestamosMovimientos_add(sMovimientos As String, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long, Optional sIDProceso As String = "-1") As XmlDocument

        Dim oXmlError As New XmlDocument, xdoc As XmlDocument
        Dim goGSQL As GSQL, gsError As String, gsRespuesta As String
        Dim goDso As Globales


        Dim oParametro As SqlClient.SqlParameter

        xdoc = New XmlDocument


        goGSQL = New GSQL(gsConexion)
        gsError = ""

        'obtener una instancia de los objectos Globales
        goDso = Globales.GetInstance
        oParametro = New SqlClient.SqlParameter
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDPRSTMMovimientos"


        oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        oParametro = oCmdEjecutar.Parameters.Add("@XMovimiento", SqlDbType.Text)
        oParametro.Value = sMovimientos
        oParametro = oCmdEjecutar.Parameters.Add("@IdProceso", SqlDbType.Decimal)
        oParametro.Value = sIDProceso
        gsRespuesta = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, gsError)

        If lError = 0 Then
            oXmlError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oXmlError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & _
                              System.Security.SecurityElement.Escape(lError & gsError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlError

    End Function
    ''' <summary>
    ''' Sends header XML to SP_ADDEncabezadoPRSTMS together with the Katios id. Only sEncabezado
    ''' reaches the procedure; sIdPrestamo is not added as a parameter.
    ''' </summary>
    Function EncabezadoPrstms_add(sEncabezado As String, sIdPrestamo As String, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument

        Dim oXmlError As New XmlDocument, xdoc As XmlDocument
        Dim goGSQL As GSQL, gsError As String, gsRespuesta As String
        Dim goDso As Globales


        Dim oParametro As SqlClient.SqlParameter

        xdoc = New XmlDocument


        goGSQL = New GSQL(gsConexion)
        gsError = ""

        'obtener una instancia de los objectos Globales
        goDso = Globales.GetInstance
        oParametro = New SqlClient.SqlParameter
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDEncabezadoPRSTMS"


        oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        oParametro = oCmdEjecutar.Parameters.Add("@XEncabezado", SqlDbType.Text)
        oParametro.Value = sEncabezado
        gsRespuesta = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, gsError)

        If lError = 0 Then
            oXmlError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oXmlError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & _
                              System.Security.SecurityElement.Escape(lError & gsError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlError

    End Function
    ''' <summary>
    ''' Sends journal header XML to SP_ADDEncabezadoDiario on the caller's transaction and returns
    ''' ERROR 0 or 10004 according to lError.
    ''' </summary>
    Function EncabezadoDiario_add(sEncabezado As String, oCmdEjecutar As SqlClient.SqlCommand, ByRef lError As Long) As XmlDocument

        Dim oXmlError As New XmlDocument, xdoc As XmlDocument
        Dim goGSQL As GSQL, gsError As String, gsRespuesta As String
        Dim goDso As Globales


        Dim oParametro As SqlClient.SqlParameter

        xdoc = New XmlDocument


        goGSQL = New GSQL(gsConexion)
        gsError = ""

        'obtener una instancia de los objectos Globales
        goDso = Globales.GetInstance
        oParametro = New SqlClient.SqlParameter
        oCmdEjecutar.Parameters.Clear()
        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_ADDEncabezadoDiario"


        oParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oParametro.Value = gsIdKatios
        oParametro = oCmdEjecutar.Parameters.Add("@XEncabezado", SqlDbType.Text)
        oParametro.Value = sEncabezado
        gsRespuesta = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lError, gsError)

        If lError = 0 Then
            oXmlError.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oXmlError.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & _
                              System.Security.SecurityElement.Escape(lError & gsError) & "</DESCRIPCION></RESPUESTA>")
        End If

        Return oXmlError

    End Function

    ''' <summary>
    ''' Writes one PrstmsDetalle row as an INSERT statement built from text. The action decides
    ''' which columns carry the value: DB fills Debito, CR fills Credito, and ACTUALIZACION fills
    ''' the current and previous state columns. Any other action leaves both amounts at 0 and both
    ''' states empty.
    ''' </summary>
    Public Function prestamosDetalle_add(ByVal sNombre As String, _
                                         ByVal sAccion As String, _
                                         ByVal sValor As String, _
                                         ByVal sValorA As String, _
                                         ByVal sNoCuota As String, _
                                         ByVal sFechaPago As String, _
                                         ByVal sIdPrestamo As String, _
                                         ByVal IIdtrx As String) As XmlDocument

        Dim dCredito As Double, dDebito As Double, sEstadoA As String, sEstadoD As String, sQuery As String, iReturn As Long, sError As String
        Dim xdocRta As New XmlDocument, xdocTmp As New XmlDocument
        Dim gsGSQL As GSQL, gslDS As Globales
        gsGSQL = New GSQL(gsConexion)

        gslDS = Globales.GetInstance
        Dim qNodes As XmlNodeList
        Dim qNode As XmlNode, qAttr As XmlAttribute
        Dim cParameter As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim sRespuesta As String
        ' ToUpper makes the match case-insensitive, so "db", "Db" and "DB" all take the debit
        ' branch.
        Select Case sAccion.ToUpper
            Case "DB"
                ' The string is converted to Double using the current culture, and text that is
                ' not a number throws here before any SQL is built.
                dDebito = sValor
                dCredito = 0
                sEstadoA = Nothing
                ' VB's Replace returns Nothing for a Nothing input, and & treats Nothing as an
                ' empty string. The Estado and EAnterior columns therefore receive '' for debit
                ' and credit rows.
                sEstadoD = Nothing

            Case "CR"
                dDebito = 0
                dCredito = sValor
                sEstadoA = Nothing
                sEstadoD = Nothing

            Case "ACTUALIZACION"
                dDebito = 0
                dCredito = 0
                sEstadoA = sValor
                sEstadoD = sValorA

        End Select


        sQuery = "INSERT INTO PrstmsDetalle ( IdKatios, IdPrestamo, Nombre, Debito , Credito , Estado , EAnterior , IdTRX,NoCuota,FechaPago,Fecha) values ("
        sQuery = sQuery & "'" & Replace(gsIdKatios, "'", "''") & "',"
        sQuery = sQuery & "'" & Replace(sIdPrestamo, "'", "''") & "',"
        sQuery = sQuery & "'" & Replace(sNombre, "'", "''") & "',"
        ' Invariant formatting keeps the decimal point as a dot. For example, 1234.5 becomes
        ' 1234.5 rather than 1234,5, which the comma-separated VALUES list would read as two
        ' values.
        sQuery = sQuery & "" & dDebito.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sQuery = sQuery & "" & dCredito.ToString(System.Globalization.CultureInfo.InvariantCulture) & ","
        sQuery = sQuery & "'" & Replace(sEstadoA, "'", "''") & "',"
        sQuery = sQuery & "'" & Replace(sEstadoD, "'", "''") & "',"
        sQuery = sQuery & "'" & Replace(IIdtrx, "'", "''") & "',"
        sQuery = sQuery & "'" & Replace(sNoCuota, "'", "''") & "',"
        sQuery = sQuery & "'" & Replace(sFechaPago, "'", "''") & "',"
        ' The Fecha column is stamped from the clock of the machine running this code, not from
        ' the database server.
        sQuery = sQuery & "'" & Date.Now.ToString("yyy/MM/dd HH:mm:ss") & "')"
        ' The statement runs through SQL_EjecutaSentencia without any command or transaction from
        ' this class. Failure here is reported with code 10003, unlike the 10004 used by the
        ' stored-procedure wrappers.
        If gsGSQL.SQL_EjecutaSentencia(sQuery, iReturn, sRespuesta) Then
            xdocRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
            Return xdocRta
        Else
            Return gslDS.ArmarRtaError("10003", iReturn & sRespuesta)
        End If

    End Function

    ''' <summary>
    ''' Opens its own transaction, runs SP_UPDADDPRESTAMOSCARGOS with the charge data and commits
    ''' when the code is 0 or rolls back otherwise. It returns Nothing when no transaction can be
    ''' opened, so callers must check for Nothing as well as the ERROR value.
    ''' </summary>
    Public Function prestamosCargos_insertUpdate(ByVal sIdPrestamo As String, _
                                                 ByVal sTipoCargo As String, _
                                                 ByVal sNombre As String, _
                                                 ByVal dValor As Double, _
                                                 ByVal bFinIncluido As Integer, _
                                                 ByVal sMetodo As String, _
                                                 ByVal sCuenta As String) As XmlDocument

        Dim lCodigoError As Long
        Dim xdocRta As New XmlDocument, xDocTmp As New XmlDocument
        Dim oCmdEjecutar As SqlClient.SqlCommand
        Dim goGSQL As New GSQL(gsConexion)
        Dim goDS As Globales = Globales.GetInstance()
        Dim xCP As XmlNode, xDocTransaccion As XmlDocument
        Dim nodoParametro As SqlClient.SqlParameter = New SqlClient.SqlParameter, sRespuesta As String, sError As String

        oCmdEjecutar = goGSQL.crearTransaccion(lCodigoError, sError)
        If oCmdEjecutar Is Nothing Then
            goGSQL.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_UPDADDPRESTAMOSCARGOS"

        nodoParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        nodoParametro.Value = gsIdKatios

        nodoParametro = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
        nodoParametro.Value = sIdPrestamo

        nodoParametro = oCmdEjecutar.Parameters.Add("@TipoCargo", SqlDbType.VarChar)
        nodoParametro.Value = sTipoCargo

        nodoParametro = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        nodoParametro.Value = sNombre

        nodoParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        ' The Double amount is sent as a Decimal parameter, and bFinIncluido goes out as an Int
        ' even though its name suggests a flag.
        nodoParametro.Value = dValor

        nodoParametro = oCmdEjecutar.Parameters.Add("@FinIncluido", SqlDbType.Int)
        nodoParametro.Value = bFinIncluido

        nodoParametro = oCmdEjecutar.Parameters.Add("@Metodo", SqlDbType.VarChar)
        nodoParametro.Value = sMetodo

        nodoParametro = oCmdEjecutar.Parameters.Add("@Cuenta", SqlDbType.VarChar)
        nodoParametro.Value = sCuenta

        sRespuesta = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lCodigoError, sError)
        ' The connection is closed right after commit or rollback, so the command cannot be reused
        ' once this method returns.
        If lCodigoError = 0 Then
            oCmdEjecutar.Transaction.Commit()
            goGSQL.closeConnection()
            xdocRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oCmdEjecutar.Transaction.Rollback()
            goGSQL.closeConnection()
            xdocRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lCodigoError & sError) & "</DESCRIPCION></RESPUESTA>")

        End If
        Return xdocRta

    End Function
    ''' <summary>
    ''' Same flow and parameters as prestamosCargos_insertUpdate, but it calls
    ''' SP_UPDPRESTAMOSCARGOS. Choosing between the two methods chooses which procedure handles the
    ''' charge.
    ''' </summary>
    Public Function prestamosCargos_upd(ByVal sIdPrestamo As String, _
                                        ByVal sTipoCargo As String, _
                                        ByVal sNombre As String, _
                                        ByVal dValor As Double, _
                                        ByVal bFinIncluido As Integer, _
                                        ByVal sMetodo As String, _
                                        ByVal sCuenta As String) As XmlDocument

        Dim lCodigoError As Long
        Dim xdocRta As New XmlDocument, xDocTmp As New XmlDocument
        Dim oCmdEjecutar As SqlClient.SqlCommand
        Dim goGSQL As New GSQL(gsConexion)
        Dim goDS As Globales = Globales.GetInstance()
        Dim xCP As XmlNode, xDocTransaccion As XmlDocument
        Dim nodoParametro As SqlClient.SqlParameter = New SqlClient.SqlParameter, sRespuesta As String, sError As String

        oCmdEjecutar = goGSQL.crearTransaccion(lCodigoError, sError)
        If oCmdEjecutar Is Nothing Then
            goGSQL.closeConnection()
            Return Nothing
        End If

        oCmdEjecutar.CommandType = CommandType.StoredProcedure
        oCmdEjecutar.CommandText = "SP_UPDPRESTAMOSCARGOS"

        nodoParametro = oCmdEjecutar.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        nodoParametro.Value = gsIdKatios

        nodoParametro = oCmdEjecutar.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
        nodoParametro.Value = sIdPrestamo

        nodoParametro = oCmdEjecutar.Parameters.Add("@TipoCargo", SqlDbType.VarChar)
        nodoParametro.Value = sTipoCargo

        nodoParametro = oCmdEjecutar.Parameters.Add("@Nombre", SqlDbType.VarChar)
        nodoParametro.Value = sNombre

        nodoParametro = oCmdEjecutar.Parameters.Add("@Valor", SqlDbType.Decimal)
        nodoParametro.Value = dValor

        nodoParametro = oCmdEjecutar.Parameters.Add("@FinIncluido", SqlDbType.Int)
        nodoParametro.Value = bFinIncluido

        nodoParametro = oCmdEjecutar.Parameters.Add("@Metodo", SqlDbType.VarChar)
        nodoParametro.Value = sMetodo

        nodoParametro = oCmdEjecutar.Parameters.Add("@Cuenta", SqlDbType.VarChar)
        nodoParametro.Value = sCuenta

        sRespuesta = goGSQL.sql_EjecutarProcedimientoXTransaccion(oCmdEjecutar, lCodigoError, sError)
        ' A nonzero code rolls back and returns ERROR 10004, with the code and message joined in
        ' DESCRIPCION.
        If lCodigoError = 0 Then
            oCmdEjecutar.Transaction.Commit()
            goGSQL.closeConnection()
            xdocRta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            oCmdEjecutar.Transaction.Rollback()
            goGSQL.closeConnection()
            xdocRta.LoadXml("<RESPUESTA><ERROR>10004</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(lCodigoError & sError) & "</DESCRIPCION></RESPUESTA>")

        End If
        Return xdocRta

    End Function

End Class
