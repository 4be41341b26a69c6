' Exports query results to files and reports the outcome as a RESPUESTA document with an ERROR
' code and a LISTA value, which holds the file path or the error code. Most routines build a
' SqlCommand or SQL text, filter by gsIdKatios or use the company database from getEmpresaBDat,
' and save the result as CSV, XML, an EPPlus workbook or a text report. CargarPlantillaV13 and
' CargarPlantillaV14 first load the process record by id and mark it PROCESANDO. They then hand it
' ByRef to the worker routines, which update Avance or Estado through updateProceso. The audit and
' the two missing-data exports also log their counts with insertLogProcesosAuto.
Imports PrisaDex
Imports PrisaDex.Entidades
Imports ElraZo.XmlRta
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Xml
Imports System.IO
Imports System.Web.Services
Imports System.Math
Imports WE7EncCLV
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
Imports mxparser
Imports System.Net.Mail
Imports OfficeOpenXml
Imports ComprimirManager = Trace.ComprimirManager
Imports System.Web.Script.Serialization
Imports System.Management
Imports IDAutomation.LinearBarCode
Imports System.Data.OleDb


Partial Public Class FRNKatios

    ''' <summary>
    ''' Runs the named procedure and returns a RESPUESTA reply: the file path on success, or pError
    ''' and Codigo on a database error. If crearComando yields no command, it returns Nothing rather
    ''' than a reply. With isTipoArchivo 0 the rows are flattened into CSV lines; any other value
    ''' saves the raw XML.
    ''' </summary>
    Private Function ejecutarStoredGen(
                              sStoredName As String,
                              ixTotales As XmlDocument,
                              sNombre As String, ByRef oProceso As ProcesosEA, Optional isTipoArchivo As Integer = 0
                  ) As XmlDocument
        '------------------------------------------------------------------------------------------------------
        'Ejecuta un storedProcedure recibiendo los parámetros en un xml.
        'recibe: sStoredName: nombre del storedProcedure, Xml con datos
        'devuelve: El XML generado
        '------------------------------------------------------------------------------------------------------
        Dim ogsql As GSQL
        Dim xRegistros As System.Xml.XmlDocument
        Dim xNode As XmlNode
        Dim Globales As Globales
        Dim Codigo As String
        Dim pError As Long
        Dim respuesta As XmlDocument
        Dim xParametro As SqlParameter = New SqlParameter
        Dim iCmd As SqlCommand
        xRegistros = New XmlDocument
        respuesta = New XmlDocument

        Dim lstFilaError As List(Of String) = New List(Of String)
        Dim lstTodos As List(Of Object) = New List(Of Object)
        Dim lstTodosString As List(Of Object) = New List(Of Object)
        Dim xnCampo As XmlNode
        Dim xatCampo As XmlAttribute

        Try
            Globales = Globales.GetInstance
            ogsql = New GSQL(gsConexion)
            iCmd = ogsql.crearComando(pError, Codigo) 'aqui crea conexión
            If iCmd Is Nothing Then 'hay error
                ogsql.closeConnection()
                Return Nothing
            End If

            'comienza a armar el comando para traer el xml         
            iCmd.Parameters.Clear()
            iCmd.CommandType = CommandType.StoredProcedure
            iCmd.CommandText = sStoredName

            'Parámetros puestos uno por uno
            xParametro = iCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            xParametro.Value = gsIdKatios

            'parametros recibidos en xml
            'recorre los nodos hijos del nodo DATOS (nombre del parámetro= nombre del nodo (es necesario que tenga el @))
            For Each xNode In ixTotales.SelectSingleNode("DATOS").ChildNodes
                If xNode.Name.Trim.ToUpper <> "TIPO" Then
                    xParametro = iCmd.Parameters.Add("@" + xNode.Name, SqlDbType.VarChar)
                    xParametro.Value = xNode.InnerText
                End If
            Next

            'llama al SP
            xRegistros = ogsql.sql_SeleccionRegistrosXMLExplicit(iCmd, pError, Codigo, False)
            If pError = 0 Then
                If isTipoArchivo = 0 Then
                    Dim listadoCampos As String

                    ' Each C1 element is one row, and its attributes are read in document order to
                    ' form the columns.
                    For Each xnCampo In xRegistros.SelectNodes("/RESPUESTA/C1")
                        listadoCampos = String.Empty
                        If xnCampo IsNot Nothing Then
                            lstFilaError = New List(Of String)
                            For Each xatCampo In xnCampo.Attributes
                                ' Commas inside a value are removed rather than quoted, so they
                                ' cannot add columns: attributes A="1,5" and B="x" become the line
                                ' "15,x".
                                listadoCampos = listadoCampos & xatCampo.InnerText.Replace(",", "") & ","
                                lstFilaError.Add(xatCampo.InnerText)
                            Next
                            ' Only the last separator is removed, so empty values at the end of a
                            ' row keep their columns.
                            If listadoCampos.EndsWith(",") Then listadoCampos = listadoCampos.Substring(0, listadoCampos.Length - 1)
                            lstTodosString.Add(listadoCampos)
                            lstTodos.Add(lstFilaError)
                        End If
                    Next
                    ga_pt_escribirLineaExcelCVS(lstTodosString, sNombre)
                    respuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" + sNombre + ".csv</LISTA></RESPUESTA>")
                Else
                    ' The XML branch writes the procedure output untouched to sNombre.xml, and its
                    ' LISTA names that file.
                    xRegistros.Save(sNombre + ".xml")
                    respuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" + sNombre + ".xml</LISTA></RESPUESTA>")
                End If
            Else
                respuesta.LoadXml("<RESPUESTA><ERROR>" & pError & "</ERROR><LISTA>" & Codigo & "</LISTA></RESPUESTA>")
            End If
        Catch ex As Exception
            ' Any exception, including a failed LoadXml or file write, becomes error 10003
            ' carrying the exception message.
            respuesta.LoadXml(Globales.ArmarRtaError("10003", ex.Message).OuterXml)
        End Try
        Return respuesta
    End Function

    ''' <summary>
    ''' Exports get_ExportarSolicitudes for the FECHAI–FECHAF range into a worksheet named Log. The
    ''' LISTA of the reply names sNombre.xls.
    ''' </summary>
    Private Function Exportar_get_Solicitudes(ixTotales As XmlDocument, sNombre As String, ByRef oProceso As ProcesosEA) As XmlDocument
        Dim Globales As Globales = Globales.GetInstance()
        Dim Ds As DataSet
        Dim xRegistros As System.Xml.XmlDocument
        Dim GSQL As GSQL
        Dim cont As Integer
        Dim xParametro As SqlParameter
        Dim xmlDoc1 As XmlDocument
        Dim reader As XmlReader
        Dim Codigo As String
        Dim pError As Long
        Dim arc As FileInfo
        Dim iCmd As SqlCommand

        Try
            xRegistros = New XmlDocument
            Ds = New DataSet

            GSQL = New GSQL(gsConexion)
            xParametro = New SqlParameter
            xmlDoc1 = New System.Xml.XmlDocument
            cont = 0
            arc = New IO.FileInfo(sNombre & ".xls")

            iCmd = GSQL.crearComando(pError, Codigo) 'aqui crea conexión

            If iCmd Is Nothing Then 'hay error
                GSQL.closeConnection()
                Return Nothing
            End If

            iCmd.Parameters.Clear()
            iCmd.CommandType = CommandType.StoredProcedure
            iCmd.CommandText = "get_ExportarSolicitudes"

            'Parámetros puestos uno por uno
            xParametro = iCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            xParametro.Value = gsIdKatios
            xParametro = iCmd.Parameters.Add("@Fechai", SqlDbType.VarChar)
            ' If DATOS/FECHAI or DATOS/FECHAF is missing, SelectSingleNode returns Nothing, and
            ' the resulting exception is turned into a 10003 reply by the Catch.
            xParametro.Value = ixTotales.SelectSingleNode("DATOS/FECHAI").InnerText
            xParametro = iCmd.Parameters.Add("@fechaF", SqlDbType.VarChar)
            xParametro.Value = ixTotales.SelectSingleNode("DATOS/FECHAF").InnerText
            xmlDoc1 = GSQL.sql_SeleccionRegistrosXMLExplicit(iCmd, pError, Codigo, False)

            If pError = 0 Then
                ' DataSet.ReadXml infers its tables from the shape of the result XML, and only the
                ' first inferred table reaches the sheet.
                reader = New XmlTextReader(New StringReader(xmlDoc1.OuterXml))
                Ds.ReadXml(reader)
                ' With no rows the DataSet may infer no table. In that case the workbook is
                ' written with an empty sheet, so the file named in the reply exists.
                ' EPPlus writes an Open XML package whatever the extension. Given an existing
                ' file, it opens that file rather than replacing it.
                Using excelPackage As ExcelPackage = New ExcelPackage(arc)
                    Dim worksheet As ExcelWorksheet = excelPackage.Workbook.Worksheets.Add("Log")
                    If Ds.Tables.Count > 0 Then
                        ' The True argument writes the column names as a header row in row 1, so
                        ' the data starts in row 2.
                        worksheet.Cells("A1").LoadFromDataTable(Ds.Tables(0), True)
                    End If
                    excelPackage.Save()
                End Using

                Dim xmlDoc2 As XmlDocument = New XmlDocument()
                xmlDoc2.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" + sNombre & ".xls" + "</LISTA></RESPUESTA>")
                Return xmlDoc2
            Else
                Dim xmlDoc2Tmp As XmlDocument = New XmlDocument()
                xmlDoc2Tmp.LoadXml("<RESPUESTA><ERROR>" & pError & "</ERROR><LISTA>" & Codigo & "</LISTA></RESPUESTA>")
                Return xmlDoc2Tmp
            End If

        Catch ex As Exception
            Return Globales.ArmarRtaError("10003", ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Runs get_Maestro for a single Ctivo and saves the result as sNombre.xml, replying with that
    ''' path or with the error code. There is no Try block, so exceptions reach the caller.
    ''' </summary>
    Function CargarPlantillaV16(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String, idProceso As String) As XmlDocument
        Dim Globales = New XmlDocument()
        Dim ogSql As GSQL = New GSQL(gsConexion)
        Dim xParametro As SqlParameter = New SqlParameter
        Dim pError As Long
        Dim respuesta As XmlDocument
        Dim xRegistros As New XmlDocument()

        Dim rtaerr As Integer
        rtaerr = 0
        Dim iCmdTmp As SqlCommand
        Dim Codigotmo As String
        iCmdTmp = ogSql.crearComando(pError, Codigotmo) 'aqui crea conexión
        If iCmdTmp Is Nothing Then 'hay error
            ogSql.closeConnection()
            Return Nothing
        End If
        iCmdTmp.Parameters.Clear()
        iCmdTmp.CommandType = CommandType.StoredProcedure
        iCmdTmp.CommandText = "get_Maestro"
        xParametro = iCmdTmp.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        xParametro.Value = gsIdKatios

        xParametro = iCmdTmp.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        ' The path is resolved from the document itself, so the root element of ixTotales must be
        ' CTIVO.
        xParametro.Value = ixTotales.SelectSingleNode("CTIVO").InnerText

        xRegistros = ogSql.sql_SeleccionRegistrosXMLExplicit(iCmdTmp, pError, Codigotmo, False)
        respuesta = New XmlDocument
        ' On a database error nothing is saved, and LISTA carries the code filled in by the query
        ' call.
        If pError <> 0 Then
            respuesta.LoadXml("<RESPUESTA><ERROR>" & pError & "</ERROR><LISTA>" & Codigotmo & "</LISTA></RESPUESTA>")
            Return respuesta
        End If
        xRegistros.Save(sNombre + ".xml")
        respuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" + sNombre + ".xml</LISTA></RESPUESTA>")
        Return respuesta
    End Function

    ''' <summary>
    ''' Runs SP_ARCHIVOTERCERO for the root CTIVO value and returns the procedure XML as produced.
    ''' No file is written and no RESPUESTA wrapper is added.
    ''' </summary>
    Function CargarPlantillaV15(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String, idProceso As String) As XmlDocument
        Dim Globales = New XmlDocument()
        Dim ogSql As GSQL = New GSQL(gsConexion)
        Dim xParametro As SqlParameter = New SqlParameter
        Dim pError As Long
        Dim xRegistros As New XmlDocument()

        Dim rtaerr As Integer
        rtaerr = 0
        Dim iCmdTmp As SqlCommand
        Dim Codigotmo As String
        iCmdTmp = ogSql.crearComando(pError, Codigotmo) 'aqui crea conexión
        If iCmdTmp Is Nothing Then 'hay error
            ogSql.closeConnection()
            Return Nothing
        End If
        iCmdTmp.Parameters.Clear()
        iCmdTmp.CommandType = CommandType.StoredProcedure
        iCmdTmp.CommandText = "SP_ARCHIVOTERCERO"
        xParametro = iCmdTmp.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        xParametro.Value = gsIdKatios

        xParametro = iCmdTmp.Parameters.Add("@Ctivo", SqlDbType.VarChar)
        xParametro.Value = ixTotales.SelectSingleNode("CTIVO").InnerText

        xRegistros = ogSql.sql_SeleccionRegistrosXMLExplicit(iCmdTmp, pError, Codigotmo, False)
        Return xRegistros
    End Function


    ''' <summary>
    ''' Marks the process PROCESANDO and dispatches on /DATOS/TIPO: FPER to Exportar_FaltaPersonas,
    ''' AJPO to Exportar_AjustesPosteriores, AUAJ to auditoriaAjustes. If the process cannot be
    ''' loaded, it returns error 10003.
    ''' </summary>
    Function CargarPlantillaV14(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String, idProceso As String) As XmlDocument

        Dim oProceso As ProcesosEA = getOProcesoEA(idProceso)
        Dim xRegistros As New XmlDocument()

        Dim oGlobales As Globales = Globales.GetInstance()

        If Not (oProceso Is Nothing) Then
            oProceso.Estado = "PROCESANDO"
            updateProceso(oProceso)

            Dim TipoArch As String = ""
            ' A missing TIPO node leaves the code empty, so it falls to Case Else.
            If Not ixTotales.SelectSingleNode("/DATOS/TIPO") Is Nothing Then
                TipoArch = ixTotales.SelectSingleNode("/DATOS/TIPO").InnerText
            End If

            ' The match ignores case. An empty or unknown code leaves the function result at
            ' Nothing, and the process keeps the PROCESANDO state set above.
            Select Case TipoArch.ToUpper

                Case "FPER"
                    CargarPlantillaV14 = Exportar_FaltaPersonas(ixTotales, sNombre, oProceso)

                Case "AJPO"
                    CargarPlantillaV14 = Exportar_AjustesPosteriores(ixTotales, sNombre, oProceso)

                Case "AUAJ"
                    CargarPlantillaV14 = auditoriaAjustes(ixTotales, sNombre, oProceso)

                Case Else

            End Select
        Else
            CargarPlantillaV14 = oGlobales.ArmarRtaError("10003", "No se pudo cargar proceso")

        End If

    End Function

    ''' <summary>
    ''' For each sale in the result of getVentas, checks that an adjustment exists every six months
    ''' after the purchase date, up to the last payment or now. Each missing one is appended as a
    ''' line to sNombre &amp; "AuditoriaAjustes.txt". The total of missing adjustments is logged,
    ''' and the report path is returned.
    ''' </summary>
    Private Function auditoriaAjustes(ixTotales As XmlDocument, sNombre As String, ByRef oProceso As ProcesosEA) As XmlDocument

        Dim GlobalesEA As Globales = Globales.GetInstance
        Dim dFechaTrab As Date
        Dim dFechaFinTrab As Date
        Dim dFechaAjuste As Date
        Dim xmlNewNode As XmlNode
        Dim i As Integer
        Dim DiasXfecha As Integer
        Dim fechaAjuste As Date
        Dim linea As String
        Dim contar As Integer
        Try
            Dim xmlDoc1 As XmlDocument = New XmlDocument
            ' The fixed arguments are passed as they stand; the nodes read below are
            ' RESPUESTA/vxf.
            xmlDoc1 = getVentas(Now, "890927034", "3", 1, "0")
            Dim xmlDoc2 As XmlDocument = New XmlDocument
            Dim xmlDoc3 As XmlDocument = New XmlDocument
            Dim cont As Integer = 0
            i = 0

            Dim ruta As String = sNombre + "AuditoriaAjustes.txt"

            ' An existing report is kept and appended to rather than replaced, so repeated runs
            ' add to the same file.
            If Not System.IO.File.Exists(ruta) Then
                Dim objWriter As StreamWriter = New StreamWriter(ruta)
                objWriter.Close()
            End If
            ' contar is the divisor for the progress percentage. When it is zero the loop body
            ' never runs, so no division by zero occurs.
            If Not xmlDoc1.SelectNodes("RESPUESTA/vxf") Is Nothing Then
                contar = xmlDoc1.SelectNodes("RESPUESTA/vxf").Count
            End If
            For Each xmlNewNode In xmlDoc1.SelectNodes("RESPUESTA/vxf")
                DiasXfecha = 6
                dFechaTrab = CDate(xmlNewNode.Attributes("FCompra").Value)
                fechaAjuste = dFechaTrab.AddMonths(6)
                ' All recorded adjustments of the loan are loaded once, and every expected date is
                ' looked up in that document.
                xmlDoc2 = Venta_getAjuste(xmlNewNode.Attributes("IdPrestamo").Value, "3", "890927034")
                ' A sale with no FUPago attribute is checked up to the current moment.
                If Not xmlNewNode.Attributes("FUPago") Is Nothing Then
                    dFechaFinTrab = CDate(xmlNewNode.Attributes("FUPago").Value)
                Else : dFechaFinTrab = Now
                End If

                ' With a purchase date D and a last payment fourteen months later, the loop checks
                ' D+6 and D+12 months; D+18 lies past the end and stops it.
                While fechaAjuste <= dFechaFinTrab

                    ' The match is on the exact yyyy-MM-dd text of the Fecha attribute, so a
                    ' stored Fecha in any other textual form is not found.
                    If Not xmlDoc2.SelectSingleNode("RESPUESTA/AjusteVenta[@Fecha='" & Format(fechaAjuste, "yyyy-MM-dd") & "']") Is Nothing Then
                        dFechaAjuste = CDate(xmlDoc2.SelectSingleNode("RESPUESTA/AjusteVenta[@Fecha='" & Format(fechaAjuste, "yyyy-MM-dd") & "']").Attributes("Fecha").Value)
                    Else
                        ' Nothing sets the Date to its minimum value, which never equals the
                        ' expected date, so a missing adjustment always produces a report line.
                        dFechaAjuste = Nothing
                    End If

                    If fechaAjuste <> dFechaAjuste Then
                        Dim objWriter1 As StreamWriter
                        objWriter1 = System.IO.File.AppendText(ruta)
                        ' The Ctivo comes from the child element p of the sale node, and the
                        ' expected date uses the default Date-to-text conversion.
                        linea = Format(Now, "yyyyMMdd H:mm:ss") & " | Falta ajuste fecha " & fechaAjuste & " de libranza " & xmlNewNode.SelectSingleNode("p").Attributes("Ctivo").Value
                        objWriter1.WriteLine(linea)
                        objWriter1.Close()
                        i = i + 1
                    End If
                    ' empecé a recorrer los 6 meses
                    DiasXfecha = DiasXfecha + 6
                    'pasé a calcular la nueva fecha a procesar
                    fechaAjuste = dFechaTrab.AddMonths(DiasXfecha)
                End While
                cont = cont + 1
                ' Progress is the share of sales done, rounded by CInt: after 1 of 3 sales it is
                ' 33, and after 2 of 3 it is 67.
                oProceso.Avance = CInt((100 * cont) / contar)
                updateProceso(oProceso)
            Next

            Dim objWriter2 As StreamWriter
            objWriter2 = System.IO.File.AppendText(ruta)
            linea = "Termino"
            objWriter2.WriteLine(linea)
            objWriter2.Close()

            ' i holds the count of missing adjustments over all sales, not the count of sales.
            insertLogProcesosAuto(i, "Auditoria Ajustes")
            ' The LISTA text has a space before the path.
            xmlDoc3.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & ruta & "</LISTA></RESPUESTA>")
            auditoriaAjustes = xmlDoc3
        Catch ex As Exception
            auditoriaAjustes = GlobalesEA.ArmarRtaError("10003", ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Saves every VENTAS loan whose last payment precedes its adjustment date to sNombre &amp;
    ''' "AjustePosterior.xml". On success it logs the count and sets Avance to 100; on failure it
    ''' records the error in Estado.
    ''' </summary>
    Public Function Exportar_AjustesPosteriores(ixTotales As XmlDocument, sNombre As String, ByRef oProceso As ProcesosEA) As XmlDocument

        Dim GlobalesEA As Globales = Globales.GetInstance()
        Dim pError As Long
        Dim xmlDoc1 As XmlDocument
        Dim GSQL As GSQL
        Dim cadsql As String
        Dim empresa As String
        Dim xmlDoc2 As XmlDocument
        Dim pCodigoError As String
        Dim rutaArchivo As String

        Dim totAjustes As Integer

        Try
            empresa = getEmpresaBDat()
            GSQL = New GSQL(empresa)
            xmlDoc2 = New XmlDocument
            totAjustes = 0

            xmlDoc1 = New XmlDocument
            rutaArchivo = sNombre + "AjustePosterior.xml"
            ' FOR XML EXPLICIT column names of the form ProyVentas!1!Ctivo turn each row into a
            ' ProyVentas element with Ctivo, FUPago and FechaAjuste attributes.
            cadsql = "SELECT 1 as TAG, NULL as Parent, p.Ctivo [ProyVentas!1!Ctivo], v.FUPago [ProyVentas!1!FUPago],  v.FechaAjuste [ProyVentas!1!FechaAjuste] from VentaXFondo v "
            cadsql = cadsql & "inner join Prstms p on p.IdPrestamo=v.IdPrestamo where v.FUPago< v.FechaAjuste AND P.IdKatios ='VENTAS' FOR XML EXPLICIT "
            xmlDoc2 = GSQL.sql_SeleccionRegistrosXMLExplicit(cadsql, pError, pCodigoError)
            ' The file is saved before pError is tested, so whatever document the query call
            ' returned is written on either branch.
            xmlDoc2.Save(rutaArchivo)
            If Not (xmlDoc2.SelectNodes("/RESPUESTA/ProyVentas") Is Nothing) Then
                totAjustes = xmlDoc2.SelectNodes("/RESPUESTA/ProyVentas").Count
            End If
            If pError = 0 Then
                ' The reply reports success only when the count is logged; a False result from
                ' insertLogProcesosAuto takes the error path.
                If insertLogProcesosAuto(totAjustes, "Faltan Ajustes Posteriores") Then
                    oProceso.Avance = "100"
                    updateProceso(oProceso)
                    xmlDoc1.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " + rutaArchivo + "</LISTA></RESPUESTA>")
                    Return xmlDoc1
                Else
                    ' Estado is overwritten with the error code, replacing PROCESANDO, so a failed
                    ' run can be seen on the process record.
                    oProceso.Estado = pCodigoError
                    updateProceso(oProceso)
                    Exportar_AjustesPosteriores = GlobalesEA.ArmarRtaError("10003", pCodigoError)
                End If
            Else
                oProceso.Estado = pCodigoError
                updateProceso(oProceso)
                Exportar_AjustesPosteriores = GlobalesEA.ArmarRtaError("10003", pCodigoError)
            End If
        Catch ex As Exception
            oProceso.Estado = ex.Message
            updateProceso(oProceso)
            Exportar_AjustesPosteriores = GlobalesEA.ArmarRtaError("10003", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the requested columns of the Personas row matching gsIdKatios and the given document
    ''' number and type, as FOR XML AUTO output; errors come back as a 10003 reply.
    ''' </summary>
    Public Function getAtributosPersonas(sAtributos As String, sNDoc As String, sTDoc As String) As XmlDocument
        Dim GlobalesEA As Globales = Globales.GetInstance()
        Dim pError As Long
        Dim cadsql
        Dim empresa As String
        Dim xmlDoc2 As XmlDocument
        Dim pCodigoError As String

        Try
            empresa = getEmpresaBDat()
            Dim GSQL As GSQL = New GSQL(empresa)
            xmlDoc2 = New XmlDocument

            ' The column list goes through citarColumnasPersonas, and single quotes in NDoc and
            ' TDoc are doubled so the values stay inside their string literals.
            cadsql = " select " + citarColumnasPersonas(sAtributos) + "  from Personas WITH(NOLOCK) WHERE IDKATIOS='" + gsIdKatios + "' AND NDoc ='" + Replace(sNDoc, "'", "''") + "' AND TDoc ='" + Replace(sTDoc, "'", "''") + "' FOR XML AUTO "
            xmlDoc2 = GSQL.sql_SeleccionRegistrosXMLExplicit(cadsql, pError, pCodigoError)
            If pError = 0 Then
                Return xmlDoc2
            Else
                Return GlobalesEA.ArmarRtaError("10003", pCodigoError)
            End If

        Catch ex As Exception
            Return GlobalesEA.ArmarRtaError("10003", ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Turns a comma-separated column list into bracket-quoted SQL identifiers. A bare "*" is kept
    ''' as is, and names already in brackets are unwrapped first so they are not quoted twice.
    ''' </summary>
    Private Function citarColumnasPersonas(sAtributos As String) As String
        Dim columnas As New List(Of String)
        For Each sCol As String In sAtributos.Split(","c)
            Dim sNombreCol As String = sCol.Trim()
            If sNombreCol = "*" Then
                columnas.Add(sNombreCol)
            Else
                ' Length above 1 keeps a lone "[" from counting as bracketed, so it becomes "[[]"
                ' instead of being cut to an empty name.
                If sNombreCol.Length > 1 AndAlso sNombreCol.StartsWith("[") AndAlso sNombreCol.EndsWith("]") Then
                    sNombreCol = sNombreCol.Substring(1, sNombreCol.Length - 2).Replace("]]", "]")
                End If
                ' Closing brackets are doubled, so "Nombre, [Apellido], a]b" becomes
                ' "[Nombre],[Apellido],[a]]b]". An empty input yields the single identifier "[]".
                columnas.Add("[" & sNombreCol.Replace("]", "]]") & "]")
            End If
        Next
        Return String.Join(",", columnas)
    End Function

    ''' <summary>
    ''' Saves the NDoc and Ctivo of every Prstms row whose NDoc is absent from Personas to sNombre
    ''' &amp; "FaltaPersonas.xml". It logs the count and updates the process in the same way as
    ''' Exportar_AjustesPosteriores.
    ''' </summary>
    Public Function Exportar_FaltaPersonas(ixTotales As XmlDocument, sNombre As String, ByRef oProceso As ProcesosEA) As XmlDocument

        Dim GlobalesEA As Globales = Globales.GetInstance()
        Dim pError As Long
        Dim xmlDoc1 As XmlDocument
        Dim GSQL As GSQL
        Dim cadsql As String
        Dim empresa As String
        Dim xmlDoc2 As XmlDocument
        Dim pCodigoError As String
        Dim rutaArchivo As String

        Dim totPersonas As Integer

        Try
            empresa = getEmpresaBDat()
            GSQL = New GSQL(empresa)
            xmlDoc2 = New XmlDocument
            totPersonas = 0

            xmlDoc1 = New XmlDocument
            rutaArchivo = sNombre + "FaltaPersonas.xml"

            cadsql = "SELECT NDoc, Ctivo  FROM Prstms WHERE NDoc NOT IN(SELECT NDOC FROM Personas WITH(NOLOCK) )  FOR XML AUTO, TYPE"
            ' FOR XML AUTO names each element Prstms after the table, and the count below looks
            ' for those elements under a RESPUESTA root.
            xmlDoc2 = GSQL.sql_SeleccionRegistrosXML(cadsql, pError, pCodigoError)
            xmlDoc2.Save(rutaArchivo)
            If Not (xmlDoc2.SelectNodes("/RESPUESTA/Prstms") Is Nothing) Then
                totPersonas = xmlDoc2.SelectNodes("/RESPUESTA/Prstms").Count
            End If
            If pError = 0 Then
                If insertLogProcesosAuto(totPersonas, "Faltan Personas") Then
                    oProceso.Avance = "100"
                    updateProceso(oProceso)
                    xmlDoc1.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " + rutaArchivo + "</LISTA></RESPUESTA>")
                    Return xmlDoc1
                Else
                    oProceso.Estado = pCodigoError
                    updateProceso(oProceso)
                    Exportar_FaltaPersonas = GlobalesEA.ArmarRtaError("10003", pCodigoError)
                End If
            Else
                oProceso.Estado = pCodigoError
                updateProceso(oProceso)
                Exportar_FaltaPersonas = GlobalesEA.ArmarRtaError("10003", pCodigoError)
            End If
        Catch ex As Exception
            oProceso.Estado = ex.Message
            updateProceso(oProceso)
            Exportar_FaltaPersonas = GlobalesEA.ArmarRtaError("10003", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Loads the process record, marks it PROCESANDO and returns whatever UpdateFasecoldaBatch
    ''' returns. If the record cannot be loaded, it replies with error 10003.
    ''' </summary>
    Function CargarPlantillaV13(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String, idProceso As String) As XmlDocument

        Dim oProceso As ProcesosEA = getOProcesoEA(idProceso)
        Dim xRegistros As New XmlDocument()

        Dim oGlobales As Globales = Globales.GetInstance()

        If Not (oProceso Is Nothing) Then
            oProceso.Estado = "PROCESANDO"
            updateProceso(oProceso)

            Return UpdateFasecoldaBatch(ixTotales, oProceso)

        Else
            Return oGlobales.ArmarRtaError("10003", "No se pudo cargar proceso")

        End If

    End Function

End Class
