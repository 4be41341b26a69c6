' Reads and maintains bridge-account (DetallePuente), journal and portfolio detail data for the
' company database, and returns every result as an XmlDocument. Most query methods open a GSQL on
' the connection from getEmpresaBDat(), build SQL text in which caller-supplied values have their
' single quotes doubled, limit rows to one IdKatios value, and let SQL Server shape the reply with
' FOR XML. The journal queries keep only 'PR' journals whose IdDiario is not referenced as another
' entry's IdReverso, and only detail lines with Retoma IS NULL. The private routines at the end
' walk an account tree held in an XmlDocument bottom-up and write summed SaldoM0 to SaldoM11
' attributes onto each parent node.
Imports PrisaDex
Imports ElraZo
Imports System.Xml
Imports Trace.NetTrace.Logger
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpRequest
Imports FirmaElectronicaCLV

Partial Public Class FRNKatios

    ''' <summary>
    ''' Deletes the upload-document detail rows for one entity and journal within gsIdKatios. The
    ''' outcome is reduced to &lt;RESPUESTA&gt;&lt;ERROR&gt;0&lt;/ERROR&gt;&lt;/RESPUESTA&gt; when
    ''' SQL_EjecutaSentencia returns True, and to ERROR 1 otherwise. fnError and fsResultado are not
    ''' copied into the reply, so callers see neither a row count nor error text.
    ''' </summary>
    Public Function eliDetalleUploadDocumentos(ByVal isEntidad As String, ByVal isIdDiario As String) As XmlDocument
        Dim fnError As Long, objGSQL As GSQL
        Dim isConexion As String, fsSQL As String, fsResultado As String
        isConexion = getEmpresaBDat()
        objGSQL = New GSQL(isConexion)
        fsResultado = ""

        Dim xDocResult, xDocRespuesta As New XmlDocument

        ' Single quotes in the caller's values are doubled, so a value such as O'Brien stays
        ' inside its string literal. gsIdKatios is concatenated as it is.
        Dim sSQL() As String = {"DELETE FROM DetalleUploadDocumentos ",
                                " WHERE IdKatios = '" & gsIdKatios & "'",
                                " AND Entidad='" & Replace(isEntidad, "'", "''") & "'",
                                " AND IdDiario='" & Replace(isIdDiario, "'", "''") & "' "}

        fsSQL = String.Concat(sSQL)
        If objGSQL.SQL_EjecutaSentencia(fsSQL, fnError, fsResultado) Then
            xDocRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR></RESPUESTA>")
        Else
            xDocRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR></RESPUESTA>")
        End If

        Return xDocRespuesta

    End Function

    ''' <summary>
    ''' Counts upload-document rows with the given CodPrincipal whose journal Memo matches isMemo.
    ''' The count comes back as a single &lt;AUD Cantidad="n"/&gt; element. COUNT always produces
    ''' one row, so a miss yields Cantidad="0" rather than an empty document.
    ''' </summary>
    Public Function validarMemoDocumento(ByVal isMemo As String, ByVal isCodPrincipal As String) As XmlDocument
        Dim fnError As Long, objGSQL As GSQL
        Dim isConexion As String, fsSQL As String, fsResultado As String
        isConexion = getEmpresaBDat()
        objGSQL = New GSQL(isConexion)
        fsResultado = ""

        Dim xDocResult As New XmlDocument

        Dim sSQL() As String = {"SELECT COUNT(1) AS Cantidad",
                                " FROM DetalleUploadDocumentos dud WITH(NOLOCK)",
                                " INNER JOIN Diario dia WITH(NOLOCK) ON dia.IdKatios = dud.IdKatios AND dia.IdDiario = dud.IdDiario AND dia.Memo LIKE '" & Replace(isMemo, "'", "''") & "'",
                                " WHERE dud.IdKatios = '" & gsIdKatios & "'",
                                " AND dud.CodPrincipal='" & Replace(isCodPrincipal, "'", "''") & "'",
                                " FOR XML RAW('AUD'), TYPE "}

        fsSQL = String.Concat(sSQL)
        Return objGSQL.sql_SeleccionRegistrosXML(fsSQL, fnError, fsResultado)

    End Function

    ''' <summary>
    ''' Lists the distinct bridge ids and trimmed memos of bridges whose account has at least one
    ''' credit line in a 'PR' journal whose captured Pagaduria value equals isCodPagaduria. The rows
    ''' come back as AUD elements.
    ''' </summary>
    Public Function cuentasPuentePagaduria(ByVal isCodPagaduria As String) As XmlDocument

        Dim fnError As Long, objGSQL As GSQL
        Dim isConexion As String, fsSQL As String, fsResultado As String
        isConexion = getEmpresaBDat()
        objGSQL = New GSQL(isConexion)
        fsResultado = ""

        Dim xDocResult As New XmlDocument

        ' The INNER JOIN on valorescapturasdinamicas makes the Pagaduria capture mandatory, so
        ' journals without a capture never qualify. DISTINCT collapses the many journal lines of
        ' one bridge into one row per IDPuente and Memo pair.
        fsSQL = "SELECT DISTINCT LTRIM(RTRIM(dtp.IDPuente)) AS IDPuente, LTRIM(RTRIM(dtp.Memo)) AS Memo" &
                " FROM DetallePuente dtp WITH(NOLOCK)" &
                " INNER JOIN ContaDetalle DTL ON DTL.Retoma IS NULL AND DTL.IdKatios=dtp.IDKatios AND DTL.Credito<>0" &
                " INNER JOIN CUENTAS CTA ON DTL.IdCuenta=CTA.IdCuenta AND DTL.IdKatios=CTA.IdKatios AND CTA.IdCuenta=dtp.IDCuenta" &
                " INNER JOIN Diario DIR ON DTL.IdDiario=DIR.IdDiario AND DTL.IdKatios=DIR.IdKatios and DIR.TipoTRX='PR'" &
                " AND DIR.IdDiario NOT IN (SELECT IDREVERSO FROM Diario WHERE IdReverso<>'-1')" &
                " INNER JOIN valorescapturasdinamicas vcd WITH(NOLOCK) ON vcd.IdKatios = DTL.IdKatios" &
                " AND vcd.Descripcion = 'Pagaduria' AND vcd.IDDiario = DIR.IdDiario AND vcd.Valor = '" & Replace(isCodPagaduria, "'", "''") & "'" &
                " INNER JOIN TRX ON DIR.IdTrx=TRX.IdTrx AND DIR.IdKatios=TRX.IdKatios" &
                " WHERE dtp.IDKatios = '" & gsIdKatios & "' FOR XML RAW('AUD'), TYPE "

        Return objGSQL.sql_SeleccionRegistrosXML(fsSQL, fnError, fsResultado)

    End Function

    ''' <summary>
    ''' Returns the credit lines posted to bridge accounts that still have an empty Estado. Each row
    ''' carries the bridge id, journal data, the third party's name, the loan holder, the loan's
    ''' Ctivo and the Pagaduria. The rows come back as DPUENTE elements, newest FechaEfectiva first.
    ''' </summary>
    Public Function cargarCuentasPuenteSinProyecto(ByVal isCodPagaduria As String) As XmlDocument

        Dim fnError As Long, objGSQL As GSQL
        Dim isConexion As String, fsSQL As String, fsResultado As String
        isConexion = getEmpresaBDat()
        objGSQL = New GSQL(isConexion)
        fsResultado = ""

        fsSQL = "SELECT dtp.IdPuente, DTL.IdDetalle,DTL.IdDiario,CTA.IdCuenta,DIR.Memo,ISNULL(DIR.XMLGIRO,'<RESPUESTA/>') AS XMLGIRO,"
        fsSQL = fsSQL & " CTA.Nombre, DTL.Credito AS Valor, DTL.TDocT, DTL.NDocT, Dir.FechaEfectiva, PER.Nombres AS NombreT,DIR.IdTrx, ISNULL(CEN.Ctivo, DIR.Ctivo)Ctivo,TRX.Descripcion AS Documento, DIR.Cuenta AS IdPrestamo ,"
        fsSQL = fsSQL & " TIT.Nombres AS TITULAR, TIT.NDoc AS NTITULAR, PRES.Ctivo AS CREDITO, ISNULL(vcd.Valor,'') AS Pagaduria, DTL.Estado"
        fsSQL = fsSQL & " FROM DetallePuente dtp WITH(NOLOCK)"
        ' Only lines whose Estado equals '' are kept. A NULL Estado fails the comparison as well,
        ' so only explicitly empty states are listed.
        fsSQL = fsSQL & " INNER JOIN ContaDetalle DTL WITH(NOLOCK) ON DTL.Retoma IS NULL AND DTL.IdKatios=dtp.IdKatios AND DTL.Credito<>0 AND DTL.Estado = ''"
        fsSQL = fsSQL & " INNER JOIN CUENTAS CTA ON DTL.IdCuenta=CTA.IdCuenta AND DTL.IdKatios=CTA.IdKatios"
        fsSQL = fsSQL & " AND CTA.IdCuenta = dtp.IdCuenta"
        ' The PERSONAS, Prstms, holder Personas and ContaENC joins are LEFT joins, so a missing
        ' person, loan or header yields NULL columns instead of dropping the line. Ctivo falls
        ' back to the journal's own Ctivo when no header matches.
        fsSQL = fsSQL & " LEFT JOIN PERSONAS PER ON DTL.TDocT=PER.TDoc AND DTL.NDocT=PER.NDoc AND DTL.IdKatios=PER.IdKatios"
        fsSQL = fsSQL & " INNER JOIN Diario DIR ON DTL.IdDiario=DIR.IdDiario AND DTL.IdKatios=DIR.IdKatios and DIR.TipoTRX='PR'"
        fsSQL = fsSQL & "  AND DIR.IdDiario NOT IN (SELECT IDREVERSO FROM Diario WHERE IdReverso<>'-1')"
        ' The Pagaduria capture is optional here. Without one, the Pagaduria column comes back as
        ' '' through the ISNULL in the select list.
        fsSQL = fsSQL & "  LEFT JOIN valorescapturasdinamicas vcd WITH(NOLOCK) ON vcd.IdKatios = DTL.IdKatios "
        fsSQL = fsSQL & " AND vcd.Descripcion = 'Pagaduria' AND vcd.IDDiario = DIR.IdDiario  "
        fsSQL = fsSQL & "  INNER JOIN TRX ON DIR.IdTrx=TRX.IdTrx AND DIR.IdKatios=TRX.IdKatios "
        fsSQL = fsSQL & "  LEFT JOIN Prstms PRES ON PRES.IdPrestamo=DIR.Cuenta AND PRES.IdKatios= DIR.IdKatios "
        fsSQL = fsSQL & "  LEFT JOIN Personas TIT ON TIT.NDoc=PRES.NDoc AND TIT.TDoc=PRES.TDoc AND TIT.IdKatios=PRES.IdKatios "
        fsSQL = fsSQL & "  LEFT JOIN ContaENC CEN ON CEN.IdKatios=DTL.IdKatios AND CEN.IdEncabezado= DTL.IdEncabezado "
        fsSQL = fsSQL & "  WHERE dtp.IdKatios='" & gsIdKatios & "' "
        ' A code that is empty or only spaces disables the filter and returns lines for every
        ' Pagaduria. Otherwise ISNULL turns a missing capture into '', so only lines whose capture
        ' equals the code survive. A Nothing argument fails at .Trim before any query runs.
        If Not isCodPagaduria.Trim.Equals(String.Empty) Then
            fsSQL = fsSQL & " AND ISNULL(vcd.Valor,'') = '" & Replace(isCodPagaduria, "'", "''") & "' "
        End If
        fsSQL = fsSQL & "ORDER BY Dir.FechaEfectiva DESC FOR XML RAW('DPUENTE'),TYPE"

        Return objGSQL.sql_SeleccionRegistrosXML(fsSQL, fnError, fsResultado)

    End Function

    ''' <summary>
    ''' Returns up to 750 detail lines posted to account isCategoria for the given IdKatios. iTipo
    ''' selects the amount column and its filter. sIdPrestamo narrows the lines to one loan, and
    ''' sXMLOpciones can restrict transactions and unprocessed states. Rows come back as DPUENTE
    ''' elements, newest first.
    ''' </summary>
    Public Function cartera_getDetalleCategoria(ByVal isCategoria As String, ByVal isIdKatios As String, ByVal iTipo As String, ByVal sIdPrestamo As String, ByVal sXMLOpciones As String) As XmlDocument

        Dim fnError As Long, objGSQL As GSQL
        Dim isConexion As String, fsSQL As String, fsResultado As String
        isConexion = getEmpresaBDat()
        objGSQL = New GSQL(isConexion)
        fsResultado = ""

        Dim xOpciones As New XmlDocument
        ' Any text that fails to parse, including an empty string, leaves xOpciones as Nothing.
        ' Every option filter below checks for that, so bad options only mean no IDTRX or NOPROC
        ' restriction.
        Try
            xOpciones.LoadXml(sXMLOpciones)
        Catch ex As Exception
            xOpciones = Nothing
        End Try

        Select Case iTipo
            Case "D"
                ' Case "D" reports DTL.Debito as Valor and keeps only non-zero debits. A missing
                ' Pagaduria capture is reported as '0'.
                fsSQL = "SELECT TOP 750 DPUENTE.* FROM (" &
                    " SELECT DTL.IdDetalle,DTL.IdDiario,CTA.IdCuenta,DIR.Memo,ISNULL(DIR.XMLGIRO,'<RESPUESTA/>') AS XMLGIRO, " &
                    " CTA.Nombre, DTL.Debito AS Valor, DTL.TDocT, DTL.NDocT, Dir.FechaEfectiva, PER.Nombres AS NombreT,DIR.IdTrx,ISNULL(CEN.Ctivo, DIR.Ctivo)Ctivo,TRX.Descripcion AS Documento, DIR.Cuenta AS IdPrestamo, ISNULL(vcd.Valor,'0') AS Pagaduria, DTL.Estado" &
                    " FROM ContaDetalle DTL" &
                    " INNER JOIN CUENTAS CTA ON DTL.IdCuenta=CTA.IdCuenta AND DTL.IdKatios=CTA.IdKatios" &
                    " LEFT JOIN PERSONAS PER ON DTL.TDocT=PER.TDoc AND DTL.NDocT=PER.NDoc AND DTL.IdKatios=PER.IdKatios" &
                    " INNER JOIN Diario DIR ON DTL.IdDiario=DIR.IdDiario AND DTL.IdKatios=DIR.IdKatios and DIR.TipoTRX='PR'" &
                    " AND DIR.IdDiario NOT IN (SELECT IDREVERSO FROM Diario WHERE IdReverso<>'-1')" &
                    " LEFT JOIN valorescapturasdinamicas vcd WITH(NOLOCK) ON vcd.IdKatios = DTL.IdKatios" &
                    " AND vcd.Descripcion = 'Pagaduria'" & vbTab & "AND vcd.IDDiario = DIR.IdDiario  " &
                    " INNER JOIN TRX ON DIR.IdTrx=TRX.IdTrx AND DIR.IdKatios=TRX.IdKatios " &
                    " LEFT JOIN ContaENC CEN ON CEN.IdKatios=DTL.IdKatios AND CEN.IdEncabezado= DTL.IdEncabezado " &
                    " LEFT JOIN ProyPagos pyp ON pyp.IdKatios=DTL.IdKatios AND pyp.Proyecto = DTL.Estado " &
                    " WHERE DTL.Retoma IS NULL AND DTL.IdKatios='" & Replace(isIdKatios, "'", "''") & "' AND CTA.IdCuenta='" & Replace(isCategoria, "'", "''") & "' AND DTL.Debito<>0 "
                ' An empty sIdPrestamo returns lines for all loans. Otherwise the journal's Cuenta
                ' must equal the loan id. The same rule is repeated in each branch.
                If sIdPrestamo <> "" Then
                    fsSQL = fsSQL & " AND DIR.Cuenta='" & Replace(sIdPrestamo, "'", "''") & "'"
                End If
                If Not xOpciones Is Nothing AndAlso Not xOpciones.SelectSingleNode("/RESPUESTA/IDTRX") Is Nothing Then
                    ' The InnerText of /RESPUESTA/IDTRX is handed as one quoted string to SPLIT
                    ' with ',' as the first argument. Lines are kept only when DIR.idtrx appears
                    ' in the value column SPLIT returns. An element present but empty still adds
                    ' the filter.
                    fsSQL = fsSQL & " AND DIR.idtrx IN (SELECT value from SPLIT(',','" & Replace(xOpciones.SelectSingleNode("/RESPUESTA/IDTRX").InnerText, "'", "''") & "'))"
                End If
                If Not xOpciones Is Nothing AndAlso Not xOpciones.SelectSingleNode("/RESPUESTA/NOPROC") Is Nothing Then

                    ' Both alternatives require pyp.IdDiario IS NULL, that is, no ProyPagos row
                    ' whose Proyecto equals the line's Estado has an IdDiario. A line with a NULL
                    ' Estado satisfies neither alternative and is dropped whenever NOPROC is
                    ' present.
                    fsSQL = fsSQL & " AND ((DTL.Estado <> '' AND pyp.IdDiario IS NULL) OR (DTL.Estado = '' AND pyp.IdDiario IS NULL)) "

                End If

            Case "C"
                ' Case "C" reports DTL.Credito as Valor, keeps only non-zero credits and, unlike
                ' "D", adds the loan holder's name, document and the loan's Ctivo through the
                ' Prstms and Personas left joins.
                fsSQL = "SELECT TOP 750 DPUENTE.* FROM (" &
                    " SELECT DTL.IdDetalle,DTL.IdDiario,CTA.IdCuenta,DIR.Memo,ISNULL(DIR.XMLGIRO,'<RESPUESTA/>') AS XMLGIRO, " &
                    " CTA.Nombre, DTL.Credito AS Valor, DTL.TDocT, DTL.NDocT, Dir.FechaEfectiva, PER.Nombres AS NombreT,DIR.IdTrx,ISNULL(CEN.Ctivo, DIR.Ctivo)Ctivo,TRX.Descripcion AS Documento, DIR.Cuenta AS IdPrestamo , TIT.Nombres AS TITULAR, TIT.NDoc AS NTITULAR, PRES.Ctivo AS CREDITO, ISNULL(vcd.Valor,'0') AS Pagaduria, DTL.Estado" &
                    " FROM ContaDetalle DTL" &
                    " INNER JOIN CUENTAS CTA ON DTL.IdCuenta=CTA.IdCuenta AND DTL.IdKatios=CTA.IdKatios" &
                    " LEFT JOIN PERSONAS PER ON DTL.TDocT=PER.TDoc AND DTL.NDocT=PER.NDoc AND DTL.IdKatios=PER.IdKatios" &
                    " INNER JOIN Diario DIR ON DTL.IdDiario=DIR.IdDiario AND DTL.IdKatios=DIR.IdKatios and DIR.TipoTRX='PR'" &
                    " AND DIR.IdDiario NOT IN (SELECT IDREVERSO FROM Diario WHERE IdReverso<>'-1')" &
                    " LEFT JOIN valorescapturasdinamicas vcd WITH(NOLOCK) ON vcd.IdKatios = DTL.IdKatios" &
                    " AND vcd.Descripcion = 'Pagaduria'" & vbTab & "AND vcd.IDDiario = DIR.IdDiario  " &
                    " INNER JOIN TRX ON DIR.IdTrx=TRX.IdTrx AND DIR.IdKatios=TRX.IdKatios " &
                    " LEFT JOIN Prstms PRES ON PRES.IdPrestamo=DIR.Cuenta AND PRES.IdKatios= DIR.IdKatios " &
                    " LEFT JOIN Personas TIT ON TIT.NDoc=PRES.NDoc AND TIT.TDoc=PRES.TDoc AND TIT.IdKatios=PRES.IdKatios " &
                    " LEFT JOIN ContaENC CEN ON CEN.IdKatios=DTL.IdKatios AND CEN.IdEncabezado= DTL.IdEncabezado " &
                    " LEFT JOIN ProyPagos pyp ON pyp.IdKatios=DTL.IdKatios AND pyp.Proyecto = DTL.Estado " &
                    " WHERE DTL.Retoma IS NULL AND DTL.IdKatios='" & Replace(isIdKatios, "'", "''") & "' AND CTA.IdCuenta='" & Replace(isCategoria, "'", "''") & "' AND DTL.Credito<>0 "
                If sIdPrestamo <> "" Then
                    fsSQL = fsSQL & " AND DIR.Cuenta='" & Replace(sIdPrestamo, "'", "''") & "'"
                End If
                If Not xOpciones Is Nothing AndAlso Not xOpciones.SelectSingleNode("/RESPUESTA/IDTRX") Is Nothing Then
                    fsSQL = fsSQL & " AND DIR.idtrx IN (SELECT value from SPLIT(',','" & Replace(xOpciones.SelectSingleNode("/RESPUESTA/IDTRX").InnerText, "'", "''") & "'))"
                End If
                If Not xOpciones Is Nothing AndAlso Not xOpciones.SelectSingleNode("/RESPUESTA/NOPROC") Is Nothing Then
                    fsSQL = fsSQL & " AND ((DTL.Estado <> '' AND pyp.IdDiario IS NULL) OR (DTL.Estado = '' AND pyp.IdDiario IS NULL)) "
                End If

            Case Else
                ' Any other iTipo reports DTL.Valor with no amount filter, so zero-valued lines
                ' are included. A missing Pagaduria is reported as '' rather than '0'.
                fsSQL = "SELECT TOP 750 DPUENTE.* FROM (" &
                    " SELECT DTL.IdDetalle,DTL.IdDiario,CTA.IdCuenta,DIR.Memo, ISNULL(DIR.XMLGIRO,'<RESPUESTA/>') AS XMLGIRO," &
                    " CTA.Nombre, DTL.Valor, DTL.TDocT, DTL.NDocT, Dir.FechaEfectiva, PER.Nombres AS NombreT,DIR.IdTrx,ISNULL(CEN.Ctivo, DIR.Ctivo)Ctivo,TRX.Descripcion AS Documento, DIR.Cuenta AS IdPrestamo, ISNULL(vcd.Valor,'') AS Pagaduria, DTL.Estado" &
                    " FROM ContaDetalle DTL" &
                    " INNER JOIN CUENTAS CTA ON DTL.IdCuenta=CTA.IdCuenta AND DTL.IdKatios=CTA.IdKatios" &
                    " LEFT JOIN PERSONAS PER ON DTL.TDocT=PER.TDoc AND DTL.NDocT=PER.NDoc AND DTL.IdKatios=PER.IdKatios" &
                    " INNER JOIN Diario DIR ON DTL.IdDiario=DIR.IdDiario AND DTL.IdKatios=DIR.IdKatios and DIR.TipoTRX='PR'" &
                    " AND DIR.IdDiario NOT IN (SELECT IDREVERSO FROM Diario WHERE IdReverso<>'-1')" &
                    " LEFT JOIN valorescapturasdinamicas vcd WITH(NOLOCK) ON vcd.IdKatios = DTL.IdKatios" &
                    " AND vcd.Descripcion = 'Pagaduria'" & vbTab & "AND vcd.IDDiario = DIR.IdDiario  " &
                    " INNER JOIN TRX ON DIR.IdTrx=TRX.IdTrx AND DIR.IdKatios=TRX.IdKatios " &
                    " LEFT JOIN ContaENC CEN ON CEN.IdKatios=DTL.IdKatios AND CEN.IdEncabezado= DTL.IdEncabezado " &
                    " LEFT JOIN ProyPagos pyp ON pyp.IdKatios=DTL.IdKatios AND pyp.Proyecto = DTL.Estado " &
                    " WHERE DTL.Retoma IS NULL AND DTL.IdKatios='" & Replace(isIdKatios, "'", "''") & "' AND CTA.IdCuenta='" & Replace(isCategoria, "'", "''") & "'"
                If sIdPrestamo <> "" Then
                    fsSQL = fsSQL & " AND DIR.Cuenta='" & Replace(sIdPrestamo, "'", "''") & "'"
                End If
                If Not xOpciones Is Nothing AndAlso Not xOpciones.SelectSingleNode("/RESPUESTA/IDTRX") Is Nothing Then
                    fsSQL = fsSQL & " AND DIR.idtrx IN (SELECT value from SPLIT(',','" & Replace(xOpciones.SelectSingleNode("/RESPUESTA/IDTRX").InnerText, "'", "''") & "'))"
                End If
                If Not xOpciones Is Nothing AndAlso Not xOpciones.SelectSingleNode("/RESPUESTA/NOPROC") Is Nothing Then
                    fsSQL = fsSQL & " AND ((DTL.Estado <> '' AND pyp.IdDiario IS NULL) OR (DTL.Estado = '' AND pyp.IdDiario IS NULL)) "
                End If
        End Select

        ' Sorting happens outside the derived table, so its TOP 750 rows are not ordered by date.
        ' The outer ORDER BY sorts only the rows returned. FOR XML AUTO names each element after
        ' the alias DPUENTE.
        fsSQL = fsSQL & ") DPUENTE ORDER BY DPUENTE.FechaEfectiva DESC  FOR XML AUTO,TYPE"

        Return objGSQL.sql_SeleccionRegistrosXML(fsSQL, fnError, fsResultado)

    End Function

    Public Function cartera_getDetalleSaldosF(ByVal isIdKatios As String, ByVal sIdPrestamo As String) As XmlDocument
        Dim xDocSalida, xDocError As New XmlDocument
        Dim objGSQL As New GSQL(gsConexion)
        Dim gfError As Long, iRes As Globales, fsError As String
        Dim objComando As SqlCommand, loParameter As New SqlParameter
        iRes = Globales.GetInstance()

        objComando = objGSQL.crearComando(gfError, fsError)
        ' When crearComando cannot build a command, the connection is closed and the caller gets
        ' Nothing, not an error document. Callers must test for Nothing before reading the result.
        If objComando Is Nothing Then objGSQL.closeConnection() : Return Nothing

        objComando.CommandType = CommandType.StoredProcedure
        objComando.CommandText = "SP_GETTRXSaldosF"
        loParameter = objComando.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        loParameter.Value = gsIdKatios
        loParameter = objComando.Parameters.Add("@IdPrestamo", SqlDbType.VarChar)
        loParameter.Value = sIdPrestamo

        Dim xDoc As New XmlDocument
        ' Parameters are bound as VarChar values rather than spliced into text, so the loan id
        ' needs no quote doubling here.
        xDoc = objGSQL.sql_SeleccionRegistrosXMLExplicit(objComando, gfError, fsError, False)
        If gfError = 0 Then
            Return xDoc
        End If

        ' The numeric code and the message are joined without a separator and escaped. For
        ' example, 547 and "a<b" become "547a&lt;b", which keeps the DESCRIPCION element
        ' well-formed whatever the message contains.
        xDocError.LoadXml("<RESPUESTA><ERROR>10003</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(gfError & fsError) & "</DESCRIPCION></RESPUESTA>")
        Return xDocError
    End Function

    ''' <summary>
    ''' Reads the configuration row of one bridge within the given IdKatios as a &lt;PUENTE .../&gt;
    ''' element. ISNULL defaults make xmldocumento and xmlplantilla at least '&lt;RESPUESTA/&gt;',
    ''' IdTRXOrigen at least '', and Redirect '0', so those attributes are always present. An
    ''' unknown bridge yields no PUENTE element.
    ''' </summary>
    Public Function cartera_getDetallePuente(ByVal isIdPuente As String, ByVal isIdKatios As String) As XmlDocument

        Dim fnError As Long, objGSQL As GSQL
        Dim isConexion As String, fsSQL As String, fsResultado As String
        isConexion = getEmpresaBDat()
        objGSQL = New GSQL(isConexion)
        fsResultado = ""

        fsSQL = "SELECT IDPuente,IDCuenta,IDTrx,Tipo,Seccion,Multiple,ISNULL(Memo,'') as Memo" &
                ", ISNULL(xmldocumentos, '<RESPUESTA/>') as xmldocumento, " &
                "ISNULL(xmlplantilla, '<RESPUESTA/>') as xmlplantilla, ISNULL(PUENTE.IdTRXOrigen, '') AS IdTRXOrigen" &
                ", ISNULL(PUENTE.Redirect, '0') AS Redirect " &
                "FROM DetallePuente AS PUENTE  WHERE PUENTE.IdKatios='" & Replace(isIdKatios, "'", "''") & "' AND PUENTE.IDPuente='" & Replace(isIdPuente, "'", "''") & "' " &
                " FOR XML AUTO,TYPE"
        Return objGSQL.sql_SeleccionRegistrosXML(fsSQL, fnError, fsResultado)

    End Function

    ''' <summary>
    ''' Starts the balance roll-up at each direct child of the document, typically its root element.
    ''' The root itself is never summed, only the nodes below it.
    ''' </summary>
    Private Sub recorrer_Sumar_CuentasV2(ByVal isKatios As String, ByVal xPuc As XmlDocument)
        For Each xNode As XmlNode In xPuc
            recorrerCuentasRecursivoV2(xNode, xPuc)
        Next xNode
    End Sub

    ''' <summary>
    ''' Walks the tree depth-first. Each child's own subtree is summed before the child is, so by
    ''' the time a node is totalled its children already hold their subtotals. Leaf nodes are
    ''' visited but keep their own values.
    ''' </summary>
    Private Sub recorrerCuentasRecursivoV2(ByRef xNodeCuentas As XmlNode, ByVal xPuc As XmlDocument)
        Dim xDoc As New XmlDocument
        If xNodeCuentas.HasChildNodes Then
            For Each xNode As XmlNode In xNodeCuentas.ChildNodes
                ' Example: the root holds account A, and A holds a1 with SaldoM0="10" and a2 with
                ' SaldoM0="5". Recursing into A leaves a1 and a2 as they are, then summing A
                ' writes SaldoM0="15" onto it.
                recorrerCuentasRecursivoV2(xNode, xPuc)
                'Sumar el nivel!!
                sumaNodeV2(xNode, xPuc)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Replaces xNode's SaldoM0 to SaldoM11 with the sums of the same attributes over its direct
    ''' children. Values are read with CDbl and written back with CStr, so both follow the current
    ''' culture's number format. Nodes without children are left untouched.
    ''' </summary>
    Private Sub sumaNodeV2(ByRef xNode As XmlNode, ByVal xPuc As XmlDocument)

        Dim xNode1 As XmlNode = Nothing
        Dim TotalSaldoM0 As Double = 0
        Dim TotalSaldoM1 As Double = 0
        Dim TotalSaldoM2 As Double = 0
        Dim TotalSaldoM3 As Double = 0
        Dim TotalSaldoM4 As Double = 0
        Dim TotalSaldoM5 As Double = 0
        Dim TotalSaldoM6 As Double = 0
        Dim TotalSaldoM7 As Double = 0
        Dim TotalSaldoM8 As Double = 0
        Dim TotalSaldoM9 As Double = 0
        Dim TotalSaldoM10 As Double = 0
        Dim TotalSaldoM11 As Double = 0
        ' Every child must carry all twelve attributes. One missing attribute, or a non-numeric
        ' value, or a text or comment child whose Attributes is Nothing, raises an exception
        ' before anything is written. The empty Catch then leaves the node with its old values.
        Try
            For Each xNode1 In xNode.ChildNodes
                TotalSaldoM0 = TotalSaldoM0 + CDbl(xNode1.Attributes("SaldoM0").InnerText)
                TotalSaldoM1 = TotalSaldoM1 + CDbl(xNode1.Attributes("SaldoM1").InnerText)
                TotalSaldoM2 = TotalSaldoM2 + CDbl(xNode1.Attributes("SaldoM2").InnerText)
                TotalSaldoM3 = TotalSaldoM3 + CDbl(xNode1.Attributes("SaldoM3").InnerText)
                TotalSaldoM4 = TotalSaldoM4 + CDbl(xNode1.Attributes("SaldoM4").InnerText)
                TotalSaldoM5 = TotalSaldoM5 + CDbl(xNode1.Attributes("SaldoM5").InnerText)
                TotalSaldoM6 = TotalSaldoM6 + CDbl(xNode1.Attributes("SaldoM6").InnerText)
                TotalSaldoM7 = TotalSaldoM7 + CDbl(xNode1.Attributes("SaldoM7").InnerText)
                TotalSaldoM8 = TotalSaldoM8 + CDbl(xNode1.Attributes("SaldoM8").InnerText)
                TotalSaldoM9 = TotalSaldoM9 + CDbl(xNode1.Attributes("SaldoM9").InnerText)
                TotalSaldoM10 = TotalSaldoM10 + CDbl(xNode1.Attributes("SaldoM10").InnerText)
                TotalSaldoM11 = TotalSaldoM11 + CDbl(xNode1.Attributes("SaldoM11").InnerText)
            Next
            ' After the loop, xNode1 still holds the last child visited. It stays Nothing only
            ' when there were no children, and in that case no attributes are written.
            If Not xNode1 Is Nothing Then
                Dim AttrSaldoM0, AttrSaldoM1, AttrSaldoM2, AttrSaldoM3, AttrSaldoM4, AttrSaldoM5, AttrSaldoM6,
                        AttrSaldoM7, AttrSaldoM8, AttrSaldoM9, AttrSaldoM10, AttrSaldoM11 As XmlAttribute
                AttrSaldoM0 = xPuc.CreateAttribute("SaldoM0")
                AttrSaldoM0.Value = CStr(TotalSaldoM0)
                ' An existing attribute is removed and the new one appended. The value is
                ' replaced, but the attribute moves to the end of the node's attribute list, which
                ' changes the order when the document is serialized.
                If Not xNode.Attributes("SaldoM0") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM0"))
                    xNode.Attributes.Append(AttrSaldoM0)
                Else
                    xNode.Attributes.Append(AttrSaldoM0)
                End If

                AttrSaldoM1 = xPuc.CreateAttribute("SaldoM1")
                AttrSaldoM1.Value = CStr(TotalSaldoM1)
                If Not xNode.Attributes("SaldoM1") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM1"))
                    xNode.Attributes.Append(AttrSaldoM1)
                Else
                    xNode.Attributes.Append(AttrSaldoM1)
                End If

                AttrSaldoM2 = xPuc.CreateAttribute("SaldoM2")
                AttrSaldoM2.Value = CStr(TotalSaldoM2)
                If Not xNode.Attributes("SaldoM2") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM2"))
                    xNode.Attributes.Append(AttrSaldoM2)
                Else
                    xNode.Attributes.Append(AttrSaldoM2)
                End If

                AttrSaldoM3 = xPuc.CreateAttribute("SaldoM3")
                AttrSaldoM3.Value = CStr(TotalSaldoM3)
                If Not xNode.Attributes("SaldoM3") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM3"))
                    xNode.Attributes.Append(AttrSaldoM3)
                Else
                    xNode.Attributes.Append(AttrSaldoM3)
                End If

                AttrSaldoM4 = xPuc.CreateAttribute("SaldoM4")
                AttrSaldoM4.Value = CStr(TotalSaldoM4)
                If Not xNode.Attributes("SaldoM4") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM4"))
                    xNode.Attributes.Append(AttrSaldoM4)
                Else
                    xNode.Attributes.Append(AttrSaldoM4)
                End If

                AttrSaldoM5 = xPuc.CreateAttribute("SaldoM5")
                AttrSaldoM5.Value = CStr(TotalSaldoM5)
                If Not xNode.Attributes("SaldoM5") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM5"))
                    xNode.Attributes.Append(AttrSaldoM5)
                Else
                    xNode.Attributes.Append(AttrSaldoM5)
                End If

                AttrSaldoM6 = xPuc.CreateAttribute("SaldoM6")
                AttrSaldoM6.Value = CStr(TotalSaldoM6)
                If Not xNode.Attributes("SaldoM6") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM6"))
                    xNode.Attributes.Append(AttrSaldoM6)
                Else
                    xNode.Attributes.Append(AttrSaldoM6)
                End If

                AttrSaldoM7 = xPuc.CreateAttribute("SaldoM7")
                AttrSaldoM7.Value = CStr(TotalSaldoM7)
                If Not xNode.Attributes("SaldoM7") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM7"))
                    xNode.Attributes.Append(AttrSaldoM7)
                Else
                    xNode.Attributes.Append(AttrSaldoM7)
                End If

                AttrSaldoM8 = xPuc.CreateAttribute("SaldoM8")
                AttrSaldoM8.Value = CStr(TotalSaldoM8)
                If Not xNode.Attributes("SaldoM8") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM8"))
                    xNode.Attributes.Append(AttrSaldoM8)
                Else
                    xNode.Attributes.Append(AttrSaldoM8)
                End If

                AttrSaldoM9 = xPuc.CreateAttribute("SaldoM9")
                AttrSaldoM9.Value = CStr(TotalSaldoM9)
                If Not xNode.Attributes("SaldoM9") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM9"))
                    xNode.Attributes.Append(AttrSaldoM9)
                Else
                    xNode.Attributes.Append(AttrSaldoM9)
                End If

                AttrSaldoM10 = xPuc.CreateAttribute("SaldoM10")
                AttrSaldoM10.Value = CStr(TotalSaldoM10)
                If Not xNode.Attributes("SaldoM10") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM10"))
                    xNode.Attributes.Append(AttrSaldoM10)
                Else
                    xNode.Attributes.Append(AttrSaldoM10)
                End If

                AttrSaldoM11 = xPuc.CreateAttribute("SaldoM11")
                AttrSaldoM11.Value = CStr(TotalSaldoM11)
                If Not xNode.Attributes("SaldoM11") Is Nothing Then
                    xNode.Attributes.Remove(xNode.Attributes("SaldoM11"))
                    xNode.Attributes.Append(AttrSaldoM11)
                Else
                    xNode.Attributes.Append(AttrSaldoM11)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same entry point as recorrer_Sumar_CuentasV2. It hands each direct child of the document to
    ''' recorrerCuentasRecursivo instead of the V2 walk.
    ''' </summary>
    Private Sub recorrer_Sumar_Cuentas(ByVal isKatios As String, ByVal xPuc As XmlDocument)
        For Each xNode As XmlNode In xPuc
            recorrerCuentasRecursivo(xNode, xPuc)
        Next xNode
    End Sub

End Class
