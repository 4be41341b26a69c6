' Reads a report template definition from the database by its code, builds the output file name,
' deletes earlier output files with that name, and hands the work to a loader chosen by the
' template's TipoEjecucion attribute. Most loaders receive the process input XML and the template
' node. They return an XML RESPUESTA whose ERROR is 0 and whose LISTA holds the produced file, or
' an error document built by ArmarRtaError. Type 23 runs the sale adjustment check in this file.
' The two Excel exporters are reached through the loader for type 17, which picks one by
' DATOS/TIPO.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Fachada.FachadaM2
Imports PrisaDex
Imports WnvPdfMerge
Imports Trace.we7Trace
Imports OfficeOpenXml
Imports System.Data

Partial Public Class FRNKatios

    ''' <summary>
    ''' Runs the SP_GETPlantilla query, takes the PLANTILLA element for the code, resolves the
    ''' output path under pathBase\Docs\PlantillaDC, clears old files and dispatches. pathFTP is
    ''' only forwarded to the loaders for types 10 and 11.
    ''' </summary>
    Public Function CargarPlantilla(proceso As ProcesosEA, pathBase As String, Optional pathFTP As String = "") As System.Xml.XmlDocument
        Dim iNumReg As Long
        Dim sMsgErr As String
        Dim sFiltro As String
        Dim Codigo As String = proceso.IdPlantilla
        Dim oParam As SqlParameter

        Dim idProceso As String
        Dim tipoSalida As String
        Dim iTipoArchivo As Integer

        ' proceso.Data1 must be well-formed XML, because LoadXml throws before any database work
        ' starts. The parsed document goes to every loader except the one for type 23.
        Dim ixPlantillaArchivo As New XmlDocument
        ixPlantillaArchivo.LoadXml(proceso.Data1)

        iTipoArchivo = proceso.TipoArchivo
        idProceso = proceso.IdProceso

        Dim oG As Globales
        Dim oGSQL As GSQL
        Dim ixPlantilla As New XmlDocument
        Dim ixRegistros As New XmlDocument
        oGSQL = New GSQL(gsConexion)
        Dim oCmd As SqlCommand
        Dim NoArchivosxHilo As Integer
        Dim NombreIn As String = ""
        NoArchivosxHilo = 0

        oParam = New SqlParameter()
        oG = RenveRex.Globales.GetInstance()

        oCmd = oGSQL.crearComando(iNumReg, sMsgErr)
        ' When no command can be created, the connection is closed and Nothing is returned, not an
        ' error document, so callers must handle Nothing.
        If oCmd Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        oCmd.CommandType = CommandType.StoredProcedure ' Tipo de comando, en este caso un Stored Procedure
        oCmd.CommandText = "SP_GETPlantilla"
        oParam = oCmd.Parameters.Add("@Codigo ", SqlDbType.VarChar)
        oParam.Value = Codigo

        Dim ixAux As XmlDocument = New XmlDocument
        ixAux = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, iNumReg, sMsgErr, False)
        ' A zero iNumReg is the success path. Any other value returns error 10003, whose text is
        ' the count followed directly by the message.
        If iNumReg = 0 Then
            ' The result must hold a PLANTILLA element whose CODPLANTILLA equals the code, and
            ' later steps read its TipoEjecucion attribute without a check.
            Dim ixPlantilla_tmp As XmlNode = ixAux.DocumentElement.SelectSingleNode("PLANTILLA[@CODPLANTILLA='" + Codigo + "']")
            Dim rutaSalida As String = pathBase & "\Docs\PlantillaDC"
            If ixPlantilla_tmp.Attributes("NomArchivoSalida") IsNot Nothing Then
                NombreIn = ixPlantilla_tmp.Attributes("NomArchivoSalida").InnerText
                If NombreIn <> "" Then
                    ' NomArchivoSalida is split on "+". Plain parts are copied as they are. For
                    ' example, "Ventas+@Fecha_yyyyMM" gives "Ventas" followed by the current year
                    ' and month as six digits.
                    Dim aSplit() As String = NombreIn.Split("+")
                    For Each sPart As String In NombreIn.Split("+")
                        If sPart.StartsWith("@") Then
                            ' For an "@" part, only the text before the first underscore selects
                            ' the token and only the text between the first and second underscore
                            ' is the date format. "@" tokens other than @Fecha add nothing to the
                            ' name.
                            Select Case sPart.Split("_").GetValue(0)
                                Case "@Fecha"
                                    tipoSalida = tipoSalida & Now.ToString(sPart.Split("_").GetValue(1))
                            End Select
                        Else
                            tipoSalida = tipoSalida & sPart
                        End If
                    Next
                End If

            End If
            ' MaxNoReg is optional, but when present it must convert with CInt or the call throws.
            If ixPlantilla_tmp.Attributes("MaxNoReg") IsNot Nothing Then
                NoArchivosxHilo = CInt(ixPlantilla_tmp.Attributes("MaxNoReg").InnerText)
            End If
            ' Every file in the output folder whose name is the built name with any extension is
            ' deleted, so a run never leaves an older result beside the new one. The folder must
            ' already exist, or GetFiles throws.
            Dim Aeliminar() As String = Directory.GetFiles(rutaSalida, tipoSalida & ".*")
            For Each sFile As String In Aeliminar
                File.Delete(sFile)
            Next
            ' Dispatch on TipoEjecucion. A value with no branch here, such as 5 or 9, leaves
            ' ixRegistros as a new empty XmlDocument, and that is what gets returned.
            If ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "1" Then
                ' Type 1 also gets pathBase. It builds its path with "+", which gives the same
                ' string as "&" for these operands.
                ixRegistros = CargarPlantillaV1(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida + "\" + tipoSalida, pathBase)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "2" Then
                ' Types 2, 3, 4 and 6 receive no output path.
                ixRegistros = CargarPlantillaV2(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "3" Then
                ixRegistros = CargarPlantillaV3(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "4" Then
                ixRegistros = CargarPlantillaV4(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "6" Then
                ixRegistros = CargarPlantillaV6(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "7" Then
                ' Type 7 also needs a TipoProceso attribute on the template node.
                Dim tipoProceso As String = ixPlantilla_tmp.Attributes.GetNamedItem("TipoProceso").Value
                ixRegistros = CargarPlantillaV7(Codigo, ixPlantillaArchivo,
                                                iTipoArchivo, ixPlantilla_tmp,
                                                rutaSalida & "\" & tipoSalida,
                                                tipoProceso, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "8" Then
                ixRegistros = CargarPlantillaV8(Codigo, ixPlantillaArchivo, iTipoArchivo,
                                                ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "10" Then
                ixRegistros = CargarPlantillaV10(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso, pathFTP)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "11" Then
                ixRegistros = CargarPlantillaV11(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso, pathFTP)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "12" Then
                ixRegistros = CargarPlantillaV12(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "13" Then
                ixRegistros = CargarPlantillaV13(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "14" Then
                ixRegistros = CargarPlantillaV14(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "15" Then
                ixRegistros = CargarPlantillaV15(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "16" Then
                ixRegistros = CargarPlantillaV16(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "17" Then
                ixRegistros = CargarPlantillaV17(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "18" Then
                ixRegistros = CargarPlantillaV18(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "19" Then
                ixRegistros = CargarPlantillaV19(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "20" Then
                ' Types 20 and 24 both call the type 20 loader. They pass a fixed 0 or 1 instead
                ' of the process file type.
                ixRegistros = CargarPlantillaV20(Codigo, ixPlantillaArchivo, 0, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "21" Then
                ' Types 21 and 22 pass an empty final argument.
                ixRegistros = CargarPlantillaV21(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso, "")
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "22" Then
                ixRegistros = CargarPlantillaV22(Codigo, ixPlantillaArchivo, iTipoArchivo, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso, "")
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "23" Then
                ' Type 23 ignores the template input and writes its report to the built name with
                ' a .txt extension.
                ixRegistros = validacionAjustes(rutaSalida & "\" & tipoSalida & ".txt")
            ElseIf ixPlantilla_tmp.Attributes.GetNamedItem("TipoEjecucion").Value = "24" Then
                ixRegistros = CargarPlantillaV20(Codigo, ixPlantillaArchivo, 1, ixPlantilla_tmp, rutaSalida & "\" & tipoSalida, idProceso)
            End If
        Else
            Return oG.ArmarRtaError("10003", iNumReg & sMsgErr)
        End If
        Return ixRegistros
    End Function

    ''' <summary>
    ''' Checks each sale for a recorded adjustment every six months after its purchase, until its
    ''' last payment or now. It appends one line to sArchivo for each missing adjustment, then a
    ''' closing "Fin" line, and returns the file path in LISTA.
    ''' </summary>
    Public Function validacionAjustes(sArchivo As String)
        Dim ixVentas As New XmlDocument
        Dim ixAjustesVenta As New XmlDocument
        ixVentas = Me.getVentas(Now, "890927034", "3", 1, "0")
        ' Makes sure the report path exists as a file before any line is appended.
        If Not File.Exists(sArchivo) Then
            Dim sw As New StreamWriter(sArchivo)
            sw.Close()
        End If

        Dim dFUAjuste As Date
        Dim Intervalo As Integer
        Dim dFCompra As Date
        Dim sMsg As String
        For Each NODO As XmlNode In ixVentas.SelectNodes("RESPUESTA/vxf")
            ' Checkpoints are counted in months from the purchase date, so the first one falls six
            ' months after it.
            Intervalo = 6
            dFCompra = CDate(NODO.Attributes("FCompra").Value)
            dFUAjuste = dFCompra.AddMonths(6)
            ixAjustesVenta = Me.Venta_getAjuste(NODO.Attributes("IdPrestamo").Value, NODO.Attributes("TDocF").Value, NODO.Attributes("NDocF").Value)
            Dim fu As Date
            ' The last payment date ends the checks. A sale with no FUPago is checked up to the
            ' current moment.
            If Not NODO.Attributes("FUPago") Is Nothing Then
                fu = CDate(NODO.Attributes("FUPago").Value)
            Else
                fu = Now
            End If

            While dFUAjuste <= fu
                Dim fAjuste As Date
                ' Adjustments are matched by exact date text in yyyy-MM-dd form. When none
                ' matches, fAjuste becomes #12:00:00 AM#, which is midnight of the default date
                ' and so differs from any checkpoint.
                If Not ixAjustesVenta.SelectSingleNode("RESPUESTA/AjusteVenta[@Fecha='" + Format(dFUAjuste, "yyyy-MM-dd") + "']") Is Nothing Then
                    fAjuste = CDate(ixAjustesVenta.SelectSingleNode("RESPUESTA/AjusteVenta[@Fecha='" + Format(dFUAjuste, "yyyy-MM-dd") + "']").Attributes("Fecha").Value)
                Else
                    fAjuste = #12:00:00 AM#
                End If

                ' Each missing adjustment is appended at once, with a timestamp, this instance's
                ' Idkatios, the checkpoint date and the Ctivo from the sale's p child element.
                If dFUAjuste <> fAjuste Then
                    Dim swAjuste = File.AppendText(sArchivo)
                    sMsg = Format(Now, "yyyyMMdd H:mm:ss") & " | " & "Falta ajuste " & Me.Idkatios & " fecha " & CStr(dFUAjuste) & " de libranza " & NODO.SelectSingleNode("p").Attributes("Ctivo").Value
                    swAjuste.WriteLine(sMsg)
                    swAjuste.Close()
                End If
                ' Each checkpoint is recomputed from the purchase date instead of adding six
                ' months to the previous one. A purchase on the 31st gives month-end in a short
                ' month at six months, and the 31st again at twelve.
                Intervalo = Intervalo + 6
                dFUAjuste = dFCompra.AddMonths(Intervalo)
            End While
        Next
        ' The "Fin" line is written even when no sale was checked, so the file always ends with
        ' it.
        Dim swAjuste2 = File.AppendText(sArchivo)
        sMsg = "Fin"
        swAjuste2.WriteLine(sMsg)
        swAjuste2.Close()

        Dim ixRtaOK As New XmlDocument
        ixRtaOK.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sArchivo & "</LISTA></RESPUESTA>")
        Return ixRtaOK

    End Function
    ''' <summary>
    ''' Reads the request number from /RESPUESTA/IDSOLICITUD and reports success with a fixed file
    ''' name. No file is produced here.
    ''' </summary>
    Public Function CargarPlantillaV18(Codigo As String,
                                       ixTotales As System.Xml.XmlDocument,
                                       iTipoArchivo As Integer,
                                       xNodePlantilla As XmlNode,
                                       sNombre As String, idProceso As String) As System.Xml.XmlDocument
        Dim oProceso As ProcesosEA = getOProcesoEA(idProceso)
        Dim sMsgErr As String
        Dim ixRta As New XmlDocument
        Dim booError As Boolean = False
        Dim oG As Globales = RenveRex.Globales.GetInstance()
        Dim [oF] As New Fachada.FachadaM2
        Dim sLibranzas As String
        If Not oProceso Is Nothing Then
            ' The process is marked PROCESANDO before the input is checked. The error return below
            ' leaves it in that state.
            oProceso.Estado = "PROCESANDO"
            updateProceso(oProceso)
            sLibranzas = ""
            If Not ixTotales.SelectSingleNode("/RESPUESTA/IDSOLICITUD") Is Nothing Then
                sLibranzas = ixTotales.SelectSingleNode("/RESPUESTA/IDSOLICITUD").InnerText
                ' booError never changes, so ErrDesc is always the text "False", and the response
                ' repeats it in ERR.
                oProceso.ErrDesc = booError.ToString
                updateProceso(oProceso)
                Dim ixRtaOK As New XmlDocument
                ixRtaOK.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & "sinNombre.xml" & "</LISTA><ERR>" & "" & oProceso.ErrDesc & "</ERR></RESPUESTA>")
                Return ixRtaOK
            Else
                Return oG.ArmarRtaError("10003", "No se pudo cargar los datos")
            End If

        Else
            Return oG.ArmarRtaError("10003", "No se pudo cargar proceso")
        End If

    End Function

    ''' <summary>
    ''' Marks the process as PROCESANDO and sends the request to an exporter chosen by /DATOS/TIPO.
    ''' </summary>
    Public Function CargarPlantillaV17(Codigo As String,
                                       ixTotales As System.Xml.XmlDocument,
                                       iTipoArchivo As Integer,
                                       xNodePlantilla As XmlNode,
                                       sNombre As String, idProceso As String) As System.Xml.XmlDocument

        Dim xRta As XmlDocument
        Dim oProceso As ProcesosEA = getOProcesoEA(idProceso)
        Dim sMsgErr As String
        Dim ixRta As New XmlDocument
        Dim oG As Globales = RenveRex.Globales.GetInstance()

        If Not oProceso Is Nothing Then
            oProceso.Estado = "PROCESANDO"
            updateProceso(oProceso)
            Dim sTipo As String = ""
            ' A missing TIPO element leaves the type empty, and that matches no case.
            If Not ixTotales.SelectSingleNode("/DATOS/TIPO") Is Nothing Then
                sTipo = ixTotales.SelectSingleNode("/DATOS/TIPO").InnerText
            End If

            ' The type is compared in upper case. An unknown type leaves xRta unset, so Nothing is
            ' returned.
            Select Case sTipo.ToUpper
                Case "SOLI"
                    xRta = Exportar_get_Solicitudes(ixTotales, sNombre, oProceso)
                Case "MADU"
                    xRta = Exportar_VENTASXESTADO(ixTotales, sNombre, oProceso)
                Case "FACTURA"
                    xRta = Exportar_FacturaMes(ixTotales, sNombre, oProceso)
            End Select


        Else
            Return oG.ArmarRtaError("10003", "No se pudo cargar proceso")
        End If
        Return xRta


    End Function

    ''' <summary>
    ''' Lists the active loan sales, optionally for one funder, and works out for each loan the flow
    ''' due in the invoice month. It drops loans that are past their sold flows and writes the rest
    ''' to sNombre.xls.
    ''' </summary>
    Private Function Exportar_FacturaMes(ByVal ixTotales As XmlDocument, ByVal sNombre As String, ByRef oProceso As ProcesosEA) As XmlDocument
        Dim iNumReg As Long
        Dim sMsgErr As String
        Dim ixRta As XmlDocument
        Dim oG As Globales = Globales.GetInstance
        Dim ixRtaOK As New XmlDocument
        Dim ds As New DataSet
        Dim oGSQL As New GSQL(gsConexion)
        Dim ixRegistros As New XmlDocument
        Dim NoArchivosxHilo As Integer = 0
        Dim xCsv As FileInfo = New FileInfo(sNombre + ".xls")
        Dim ixRegistrosAux As New XmlDocument

        Try
            Dim dFactura As Date
            ' FECHA is converted to a date implicitly, so its text must parse under the current
            ' culture. Without it, the invoice month is the current one.
            If ixTotales.SelectSingleNode("DATOS/FECHA") Is Nothing Then
                dFactura = Now
            Else
                dFactura = ixTotales.SelectSingleNode("DATOS/FECHA").InnerText
            End If
            Dim sFondeador As String
            If ixTotales.SelectSingleNode("DATOS/FONDEADOR") Is Nothing Then
                sFondeador = String.Empty
            Else
                sFondeador = ixTotales.SelectSingleNode("DATOS/FONDEADOR").InnerText
            End If

            Dim sql As String
            Dim nvarchar As Decimal
            Dim dFechaPago As Date
            Dim dFechaPagoAux As Date
            Dim oPrestamo As PRSTSM
            sql = "SELECT F.Nombre AS FONDEADOR, P.NDoc AS DOCUMENTO, PER.Nombres AS NOMBRE, P.Ctivo AS LIBRANZA, P.ValorCuotaCorriente AS VALORCUOTA, V.FPPago AS FECHAPRIMERPAGO , V.CVendidas AS FLUJOSVENDIDOS FROM Fondeador F LEFT JOIN VentaXFondo V ON V.NDocF = F.NDoc AND V.TDocF=F.TDoc INNER JOIN Prstms P ON P.IdPrestamo =V.IdPrestamo LEFT JOIN Personas PER ON PER.NDoc=P.NDoc AND PER.TDoc =P.TDoc WHERE V.Estado='ACTIVO' "
            ' The funder name is put into the SQL text with each single quote doubled, so a quote
            ' inside the name stays part of the string literal.
            If sFondeador <> String.Empty Then
                sql &= " AND F.NOMBRE='" & sFondeador.Replace("'", "''") & "' "
            End If
            ' FOR XML RAW returns one row element per record, with each column alias as an
            ' attribute, and the loop below reads these attributes.
            sql = sql & "ORDER BY P.Ctivo  FOR XML RAW,type"
            ixRegistros = oGSQL.sql_SeleccionRegistrosXML(sql, iNumReg, sMsgErr)

            ' The loop walks a copy, so rows can be removed from ixRegistros during the loop
            ' without disturbing the enumeration.
            ixRegistrosAux.LoadXml(ixRegistros.OuterXml)
            Dim [Lib] As String
            Try
                For Each NODO As XmlNode In ixRegistrosAux.SelectNodes("RESPUESTA/row")

                    Dim nodoLibranza As XmlNode
                    ' The node to edit is looked up by LIBRANZA and is the first row with that
                    ' value, so each loan is expected to appear once.
                    nodoLibranza = ixRegistros.SelectSingleNode("RESPUESTA/row[@LIBRANZA='" & NODO.Attributes("LIBRANZA").Value & "']")

                    nvarchar = 0
                    [Lib] = NODO.Attributes("LIBRANZA").Value
                    oPrestamo = Me.get_OPrestamo(NODO.Attributes("LIBRANZA").Value, "2")
                    dFechaPagoAux = CDate(NODO.Attributes("FECHAPRIMERPAGO").Value)
                    ' The start of the period count is one month before the first payment date.
                    dFechaPagoAux = dFechaPagoAux.AddMonths(-1)
                    Dim sFechaPago As String
                    ' The invoice payment date keeps the invoice year and month and takes its day
                    ' from that start date.
                    sFechaPago = Str(dFactura.Year)
                    sFechaPago += "/" & Str(dFactura.Month)
                    sFechaPago += "/" & Str(Math.Min(dFechaPagoAux.Day, Date.DaysInMonth(dFactura.Year, dFactura.Month)))
                    ' If that day does not exist in the invoice month, such as the 30th in
                    ' February, the last day of the invoice month is used instead.
                    dFechaPago = CDate(sFechaPago)
                    ' nvarchar is reset to 0 for each loan and passed to getPeriodos. Its value
                    ' afterwards is treated as the number of the flow due at the invoice payment
                    ' date.
                    oPrestamo.getPeriodos(dFechaPagoAux, dFechaPago, nvarchar)

                    ' A loan whose due flow number is above its sold flows has finished its sold
                    ' flows and is removed from the output.
                    If nvarchar > CDec(NODO.Attributes("FLUJOSVENDIDOS").Value) Then
                        nodoLibranza.ParentNode.RemoveChild(nodoLibranza)
                    Else

                        Dim nAtributo As Xml.XmlAttribute
                        ' For a loan with 12 sold flows and a due flow of 5, the output gets
                        ' FPAGAR 5, FPAGADOS 4 and FRESTANTES 7, plus the invoice payment date and
                        ' ESTADO ACTIVO.
                        nAtributo = ixRegistros.CreateAttribute("FEC.PAGO")
                        nAtributo.Value = dFechaPago
                        nodoLibranza.Attributes.Append(nAtributo)

                        nAtributo = ixRegistros.CreateAttribute("FPAGAR")
                        nAtributo.Value = nvarchar
                        nodoLibranza.Attributes.Append(nAtributo)

                        nAtributo = ixRegistros.CreateAttribute("FPAGADOS")
                        nAtributo.Value = nvarchar - 1
                        nodoLibranza.Attributes.Append(nAtributo)

                        nAtributo = ixRegistros.CreateAttribute("FRESTANTES")
                        nAtributo.Value = CDec(NODO.Attributes("FLUJOSVENDIDOS").Value) - nvarchar
                        nodoLibranza.Attributes.Append(nAtributo)

                        nAtributo = ixRegistros.CreateAttribute("ESTADO")
                        nAtributo.Value = "ACTIVO"
                        nodoLibranza.Attributes.Append(nAtributo)

                    End If
                Next
            Catch ex As Exception
                ' Any failure in the loop stops processing of the remaining loans. The trace
                ' records the last loan started, and iNumReg is set to -1 so the error response is
                ' returned.
                Trace.we7Trace.GetInstance.escribir(2, "FACTURA ERROR CREDITO " & [Lib], "Entro")
                iNumReg = -1
            End Try


            ' The finished row list is read into a DataSet, and its first table becomes a sheet
            ' named "Log" with a header row, written with OfficeOpenXml (EPPlus).
            If iNumReg = 0 Then

                Dim xmlReader As XmlReader = New XmlTextReader(New StringReader(ixRegistros.OuterXml))
                ds.ReadXml(xmlReader)
                ' With no rows there is no table, so no workbook is written. The success response
                ' below still names the .xls file.
                If ds.Tables.Count > 0 Then

                    Dim excel As ExcelPackage
                    Dim Worksheet As ExcelWorksheet
                    excel = New ExcelPackage(xCsv)
                    Worksheet = excel.Workbook.Worksheets.Add("Log")
                    Worksheet.Cells("A1").LoadFromDataTable(ds.Tables(0), True)
                    excel.Save()
                    excel.Dispose()
                End If
                ixRtaOK.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sNombre & ".xls" & "</LISTA></RESPUESTA>")
                ixRta = ixRtaOK
            Else
                ixRta = New XmlDocument
                ' The error response carries the code in ERROR and the message text in LISTA.
                ixRta.LoadXml("<RESPUESTA><ERROR>" & iNumReg & "</ERROR><LISTA>" & sMsgErr & "</LISTA></RESPUESTA>")
            End If

        Catch ex As Exception
            ' Any unexpected exception closes the connection and becomes error 10003 with the
            ' exception message.
            oGSQL.closeConnection()
            ixRta = oG.ArmarRtaError("10003", ex.Message)
        End Try
        Return ixRta
    End Function

    ''' <summary>
    ''' Se filtra la lectura de ventas por medio de los subestados y la función utilizada es SP_getVentasXEstado
    ''' </summary>
    Private Function Exportar_VENTASXESTADO(ByVal ixTotales As XmlDocument, ByVal sNombre As String, ByRef oProceso As ProcesosEA) As XmlDocument
        Dim iNumReg As Long
        Dim sMsgErr As String
        Dim oG As Globales = Globales.GetInstance

        Try
            Dim ixRta As New XmlDocument
            Dim ds As New DataSet
            Dim oGSQL As New GSQL(gsConexion)
            Dim oCmd As SqlCommand
            Dim oParam As SqlParameter = New SqlParameter
            Dim ixRegistros As New XmlDocument
            Dim NoArchivosxHilo As Integer = 0
            Dim xCsv As FileInfo = New FileInfo(sNombre + ".xls")

            ' When no command can be created, Nothing is returned instead of an error document.
            oCmd = oGSQL.crearComando(iNumReg, sMsgErr)
            If oCmd Is Nothing Then
                oGSQL.closeConnection()
                Return Nothing
            End If


            oCmd.Parameters.Clear()
            oCmd.CommandType = CommandType.StoredProcedure
            oCmd.CommandText = "SP_GETVENTASXESTADO"
            oParam = oCmd.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
            ' The instance's gsIdLorrinix is sent as @IDKATIOS, so each instance sees only its
            ' own sales.
            oParam.Value = gsIdLorrinix
            oParam = oCmd.Parameters.Add("@Fechai", SqlDbType.Date)
            ' FECHAI, FECHAF and SUBESTADO must all be present under DATOS. If one is missing, the
            ' outer Catch turns the failure into error 10003.
            oParam.Value = ixTotales.SelectSingleNode("DATOS/FECHAI").InnerText
            oParam = oCmd.Parameters.Add("@fechaF", SqlDbType.Date)
            oParam.Value = ixTotales.SelectSingleNode("DATOS/FECHAF").InnerText
            oParam = oCmd.Parameters.Add("@SubEstado", SqlDbType.VarChar)
            oParam.Value = ixTotales.SelectSingleNode("DATOS/SUBESTADO").InnerText

            ' The stored procedure result is turned into a DataSet and an "Log" sheet in the same
            ' way as in Exportar_FacturaMes.
            ixRegistros = oGSQL.sql_SeleccionRegistrosXMLExplicit(oCmd, iNumReg, sMsgErr, False)

            If iNumReg = 0 Then
                Dim xmlReader As XmlReader = New XmlTextReader(New StringReader(ixRegistros.OuterXml))
                ds.ReadXml(xmlReader)
                If ds.Tables.Count > 0 Then

                    Dim excel As ExcelPackage
                    Dim Worksheet As ExcelWorksheet
                    excel = New ExcelPackage(xCsv)
                    Worksheet = excel.Workbook.Worksheets.Add("Log")
                    Worksheet.Cells("A1").LoadFromDataTable(ds.Tables(0), True)
                    excel.Save()
                    excel.Dispose()
                End If
                Dim ixRtaOK As New XmlDocument
                ' Success is reported with the .xls name even when the result had no table and no
                ' file was written.
                ixRtaOK.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sNombre & ".xls" & "</LISTA></RESPUESTA>")
                Return ixRtaOK
            Else
                Dim rta As New XmlDocument
                ' A non-zero record count from the query is returned as ERROR, with the message in
                ' LISTA.
                rta.LoadXml("<RESPUESTA><ERROR>" & iNumReg & "</ERROR><LISTA>" & sMsgErr & "</LISTA></RESPUESTA>")
                Return rta
            End If

        Catch ex As Exception

            Return oG.ArmarRtaError("10003", ex.Message)
        End Try

    End Function
End Class
