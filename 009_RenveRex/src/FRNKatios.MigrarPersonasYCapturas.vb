' Adds database reads and updates for sale adjustments, process logs, loan state and fund sales,
' plus three routines that migrate records from an XML file held in storage. The query methods
' build SQL text, double any single quote in caller-supplied values, and run it through GSQL
' against either the company database or the main connection. The migration routines confirm the
' file exists, walk one node list, stop at the first record whose response carries a nonzero
' RESPUESTA/ERROR, and, when a process object is passed, store a progress percentage after each
' record. MigrarPeps runs every record's stored procedure on one command and transaction it opens
' itself, rolls back and closes on any failure, and commits only after all records succeed.
Imports System.Data.SqlClient
Imports System.Web
Imports PrisaDex
Imports PrisaDex.Entidades
Imports PrisaDex.frnKatios
Imports System.Xml
Imports System.Data
Imports PrisaDex.genEA
Imports System.Data.OleDb

Partial Public Class FRNKatios

    ''' <summary>
    ''' Reads the AjusteVenta rows for one loan and one funder document type and number. FOR XML
    ''' AUTO, TYPE makes SQL Server return them as a single XML value, which the Trx variant of the
    ''' GSQL reader loads into a document.
    ''' </summary>
    Public Function Venta_getAjuste(ByVal idPrestamo As String, ByVal tdoc As String, ByVal ndoc As String)
        Dim nError As Long
        Dim oSQL As GSQL
        Dim sSQL As String
        Dim sError As String
        Dim xmlResp As New XmlDocument
        Dim sDB As String = getEmpresaBDat()
        oSQL = New GSQL(sDB)
        ' Doubling quotes keeps each value inside its string literal; for example, O'Neil becomes
        ' O''Neil.
        sSQL = "SELECT * FROM AjusteVenta WITH(NOLOCK) WHERE IDKatios = '" & Idkatios & "' AND IDPRESTAMO='" & Replace(idPrestamo, "'", "''") & "' and tdocfondeador='" & Replace(tdoc, "'", "''") & "' and ndocfondeador='" & Replace(ndoc, "'", "''") & "'"
        sSQL = sSQL & " for xml auto, type"
        xmlResp = oSQL.sql_SeleccionRegistrosXMLTrx(sSQL, nError, sError)
        Return xmlResp
    End Function
    ''' <summary>
    ''' Returns the newest Fecha for the current company: the rows are sorted by Fecha descending
    ''' and TOP 1 keeps the first, returned as text.
    ''' </summary>
    Public Function getFechaVenta() As String
        Dim nError As Long
        Dim oSQL As GSQL
        Dim sSQL As String
        Dim sError As String
        Dim vencimiento As String
        Dim sDB As String = getEmpresaBDat()
        oSQL = New GSQL(sDB)
        sSQL = "SELECT TOP 1 Fecha  FROM AjusteVenta WHERE IdKatios ='" & gsIdKatios & "' ORDER BY Fecha DESC"
        vencimiento = oSQL.sql_SeleccionValor(sSQL, nError, sError)
        Return vencimiento
    End Function

    ''' <summary>
    ''' Returns every LogProcesosEA row for one process id, loaded as an XML document.
    ''' </summary>
    Public Function getLogProcesosEA(ByVal idProceso As String) As Xml.XmlDocument

        Dim nError As Long
        Dim oSQL As GSQL
        Dim sSQL As String
        Dim sError As String
        Dim sDB As String = getEmpresaBDat()
        oSQL = New GSQL(sDB)
        Dim xmlResp As New Xml.XmlDocument

        sSQL = "SELECT * FROM LogProcesosEA WITH (NOLOCK) WHERE Idproceso='" & Replace(idProceso, "'", "''") & "' "
        sSQL &= "FOR XML AUTO, TYPE"
        xmlResp = oSQL.sql_SeleccionRegistrosXML(sSQL, nError, sError)

        getLogProcesosEA = xmlResp

    End Function

    ''' <summary>
    ''' Sets IdEstado on the Prstms row for the loan and company, running against gsConexion rather
    ''' than the company database.
    ''' </summary>
    Public Function updateEstado(ByVal idEstadoDestino As String, ByVal idPrestamo As String) As Boolean
        Dim sSQL As String
        Dim sError As String
        Dim nError As Long
        Dim ejecuta As String
        Dim xml As New XmlDocument
        Dim XMLRespuesta As New XmlDocument()
        Dim oSql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlParameter


        sSQL = "UPDATE Prstms set IdEstado='" & Replace(idEstadoDestino, "'", "''") & "' where IdPrestamo='" & Replace(idPrestamo, "'", "''") & "' and IDKatios='" & gsIdKatios & "'"

        ejecuta = oSql.SQL_EjecutaSentencia(sSQL, nError, sError)


        ' ejecuta is a String, so assigning it to the Boolean result uses VB conversion: "True",
        ' "False" or numeric text convert, with zero becoming False; any other text throws
        ' InvalidCastException.
        updateEstado = ejecuta

    End Function

    ''' <summary>
    ''' Marks the company's ventaxfondo row for the loan and project as TERMINADO. It stores
    ''' EstadoDestino as the sub-state and dFUPago as the last payment time, then returns the
    ''' statement result as a Boolean, as updateEstado does.
    ''' </summary>
    Public Function updateEstadoVenta(ByVal EstadoDestino As String, ByVal idPrestamo As String, ByVal dFUPago As Date, proyecto As String) As Boolean
        Dim sSQL As String
        Dim sError As String
        Dim nError As Long
        Dim ejecuta As String
        Dim xml As New XmlDocument
        Dim XMLRespuesta As New XmlDocument()
        Dim oSql As New GSQL(gsConexion)
        Dim oGlobales As Globales = Globales.GetInstance()
        Dim oParam As New SqlParameter

        ' The invariant culture keeps digits and separators the same on any server culture, and
        ' SQL Server reads the unseparated yyyyMMdd form regardless of its language setting.
        sSQL = "UPDATE ventaxfondo set estado='TERMINADO',subestado='" & Replace(EstadoDestino, "'", "''") & "', FUPago='" & dFUPago.ToString("yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' where IdPrestamo='" & Replace(idPrestamo, "'", "''") & "' and IDKatios='" & gsIdKatios & "' and proyecto='" & Replace(proyecto, "'", "''") & "'"

        ejecuta = oSql.SQL_EjecutaSentencia(sSQL, nError, sError)


        updateEstadoVenta = ejecuta

    End Function
#Region "MIGRACION"

#Region "PERSONAS"

    ''' <summary>
    ''' Passes each CAPTURADINAMICA node's outer XML, with its zero-based position, to
    ''' capturaDinamicaMGR, one record at a time.
    ''' </summary>
    Public Function MigrarCapturasDinamicasCompleto(ByVal xMigracion As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument

        Dim xmlStorage As String = ""
        Dim fileExists As Boolean = False

        Dim xmlArchivo As XmlDocument = New XmlDocument
        Dim xmlRespuesta As XmlDocument = New XmlDocument

        Dim pNode As XmlNode

        ' The same xMigracion and xmlStorage pair is then passed to getXML to load the file.
        fileExists = aoStorage.existeFisico(xMigracion, xmlStorage)

        If fileExists Then
            xmlArchivo = aoStorage.getXML(xMigracion, xmlStorage)
        Else
            Throw New Exception("No existe XML")
        End If

        Dim iContador As Integer = 0
        Dim caratula As String

        Dim avance As Decimal

        Dim noError As Long
        Dim cantidadRegistros As Integer
        ' The count is taken once, up front, and serves as the divisor for progress.
        cantidadRegistros = xmlArchivo.SelectNodes("CAPTURASDINAMICAS/CAPTURADINAMICA").Count

        For Each pNode In xmlArchivo.SelectNodes("CAPTURASDINAMICAS/CAPTURADINAMICA")
            xmlRespuesta = New XmlDocument
            xmlRespuesta = capturaDinamicaMGR(pNode.OuterXml, iContador)

            ' Each response must contain RESPUESTA/ERROR. If it is missing, SelectSingleNode gives
            ' Nothing and InnerText throws, and text that is not numeric fails the conversion to
            ' Long.
            noError = xmlRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText
            If noError <> 0 Then
                ' The failing record's response is returned at once, and no later record is
                ' attempted.
                Return xmlRespuesta
            End If
            iContador = iContador + 1

            If Not oProceso Is Nothing Then
                ' Runs only after a successful record, so the count is never zero here. Example: 3
                ' of 4 records gives 75.
                avance = CType(iContador, Decimal) * 100D / CType(cantidadRegistros, Decimal)
                oProceso.Avance = Convert.ToInt32(avance)
                Me.updateProceso(oProceso)
            End If
        Next

        ' This is the last record's response. With no matching nodes, it is the empty document
        ' created above, which has no root element.
        Return xmlRespuesta

    End Function

    ''' <summary>
    ''' Same flow as the dynamic-capture migration, applied to PERSONAS/PERSONA nodes through
    ''' personasMGR.
    ''' </summary>
    Public Function MigrarPersonas(ByVal xMigracion As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument

        Dim xmlStorage As String = ""
        Dim fileExists As Boolean = False

        Dim xmlArchivo As XmlDocument = New XmlDocument
        Dim xmlRespuesta As XmlDocument = New XmlDocument

        Dim pNode As XmlNode

        fileExists = aoStorage.existeFisico(xMigracion, xmlStorage)

        If fileExists Then
            xmlArchivo = aoStorage.getXML(xMigracion, xmlStorage)
        Else
            Throw New Exception("No existe XML")
        End If

        Dim iContador As Integer = 0
        Dim caratula As String

        Dim avance As Decimal

        Dim noError As Long
        Dim cantidadRegistros As Integer
        cantidadRegistros = xmlArchivo.SelectNodes("PERSONAS/PERSONA").Count

        For Each pNode In xmlArchivo.SelectNodes("PERSONAS/PERSONA")
            xmlRespuesta = New XmlDocument
            ' iContador is still the zero-based position here, because it is incremented only
            ' after a success.
            xmlRespuesta = personasMGR(pNode.OuterXml, iContador)

            noError = xmlRespuesta.SelectSingleNode("RESPUESTA/ERROR").InnerText
            If noError <> 0 Then
                Return xmlRespuesta
            End If
            iContador = iContador + 1

            If Not oProceso Is Nothing Then
                ' The divisor cannot be zero because this line runs only inside the loop. Example:
                ' 2 of 5 gives 40.
                avance = CType(iContador, Decimal) * 100D / CType(cantidadRegistros, Decimal)
                oProceso.Avance = Convert.ToInt32(avance)
                Me.updateProceso(oProceso)
            End If
        Next

        ' An empty node list returns a document with no root element.
        Return xmlRespuesta

    End Function
    ''' <summary>
    ''' Imports PEP flags for each PEPS/PERSONA node through SP_AUOInternacionales, reusing one
    ''' command bound to one transaction for every record.
    ''' </summary>
    Public Function MigrarPeps(ByVal xMigracion As String, Optional ByVal oProceso As ProcesosEA = Nothing) As XmlDocument

        Dim xmlStorage As String = ""
        Dim fileExists As Boolean = False

        Dim xmlArchivo As XmlDocument = New XmlDocument
        Dim xmlRespuesta As XmlDocument = New XmlDocument

        '***Inicio de la transaccion
        Dim oSQL As GSQL = New GSQL(gsConexion)
        Dim transaccion As SqlClient.SqlCommand
        Dim nErrorTRX As Long
        Dim sErrorTRX As String

        ' The transaction is opened before the file check, so a missing file or bad XML is also
        ' handled by the Catch block, which rolls back and closes.
        transaccion = oSQL.crearTransaccion(nErrorTRX, sErrorTRX)
        If transaccion Is Nothing Then
            oSQL.closeConnection()
            Throw New Exception(sErrorTRX)
        End If

        '****PARAMETROS****
        Dim oParam As New SqlClient.SqlParameter


        Dim pNode As XmlNode

        Try
        fileExists = aoStorage.existeFisico(xMigracion, xmlStorage)

        If fileExists Then
            xmlArchivo = aoStorage.getXML(xMigracion, xmlStorage)
        Else
            Throw New Exception("No existe XML")
        End If

        Dim iContador As Integer = 0
        Dim caratula As String

        Dim avance As Decimal

        Dim noError As Long
        Dim cantidadRegistros As Integer
        cantidadRegistros = xmlArchivo.SelectNodes("PEPS/PERSONA").Count

        ' A journal entry is written once before the loop, labelled with the root's PCORIGEN
        ' attribute. A missing PEPS root or attribute throws NullReferenceException, which reaches
        ' the Catch block.
        Me.crearTransaccionDiario("0052", 0, "I", "Importar Peps " & xmlArchivo.SelectSingleNode("PEPS").Attributes("PCORIGEN").Value, "6901", "IMP", "", Nothing)


        For Each pNode In xmlArchivo.SelectNodes("PEPS/PERSONA")
            xmlRespuesta = New XmlDocument
            ' The command is reused, so its parameters are cleared on every pass; without this,
            ' each record would add a second set with the same names.
            transaccion.Parameters.Clear()
            transaccion.CommandType = CommandType.StoredProcedure
            transaccion.CommandText = "SP_AUOInternacionales"
            oParam = transaccion.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)


            oParam.Value = Idkatios

            oParam = transaccion.Parameters.Add("@TDOC", SqlDbType.VarChar)
            oParam.Value = pNode.Attributes("tdoc").Value
            oParam = transaccion.Parameters.Add("@NDOC", SqlDbType.VarChar)
            oParam.Value = pNode.Attributes("ndoc").Value

            oParam = transaccion.Parameters.Add("@Administra", SqlDbType.Int)
            ' CType on a missing attribute throws NullReferenceException, and on text that is not
            ' numeric it throws InvalidCastException. Either way the error reaches the Catch block
            ' and rolls back every earlier record.
            oParam.Value = CType(pNode.Attributes("Adm").Value, Integer)

            oParam = transaccion.Parameters.Add("@Ejerce", SqlDbType.Int)
            oParam.Value = CType(pNode.Attributes("Ejer").Value, Integer)

            oParam = transaccion.Parameters.Add("@Ostenta", SqlDbType.Int)
            oParam.Value = CType(pNode.Attributes("Ost").Value, Integer)

            ' The returned rows are discarded; only nErrorTRX decides success.
            oSQL.sql_SeleccionRegistrosXMLExplicitCO(transaccion, nErrorTRX, sErrorTRX)

            noError = nErrorTRX

            If noError <> 0 Then
                If Not transaccion.Transaction Is Nothing Then
                    transaccion.Transaction.Rollback()
                End If
                oSQL.closeConnection()
                ' Builds the same RESPUESTA/ERROR shape the other migrations return and adds the
                ' driver's message as DESCRIPCION. Returning here does not pass through the Catch
                ' block.
                xmlRespuesta.LoadXml("<RESPUESTA><ERROR>" & noError & "</ERROR></RESPUESTA>")
                Dim nodoMensaje As XmlElement = xmlRespuesta.CreateElement("DESCRIPCION")
                nodoMensaje.InnerText = sErrorTRX
                xmlRespuesta.DocumentElement.AppendChild(nodoMensaje)
                Return xmlRespuesta
            End If
            iContador = iContador + 1

            If Not oProceso Is Nothing Then
                ' Convert.ToInt32 on a Decimal rounds halves to even: 1 of 8 gives 12.5, which
                ' becomes 12, while 2 of 3 gives 66.67, which becomes 67.
                avance = CType(iContador, Decimal) * 100D / CType(cantidadRegistros, Decimal)
                oProceso.Avance = Convert.ToInt32(avance)
                Me.updateProceso(oProceso)
            End If
        Next
        Catch ex As Exception
            If Not transaccion.Transaction Is Nothing Then
                transaccion.Transaction.Rollback()
            End If
            oSQL.closeConnection()
            ' A bare Throw rethrows the original exception with its stack trace kept.
            Throw
        End Try

        ' Reached only when every record returned zero, so all imports are committed together.
        If Not transaccion.Transaction Is Nothing Then
            transaccion.Transaction.Commit()
        End If

        If transaccion.Connection.State = ConnectionState.Open Then
            transaccion.Connection.Close()
        End If
        ' LoadXml replaces the document's content, so success is always reported as ERROR 0 with
        ' no DESCRIPCION.
        xmlRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")

        Return xmlRespuesta

    End Function


#End Region

#End Region

End Class
