' Turns loan data held as XML into output files and reports the file name back in a small
' RESPUESTA document. CargarPlantillaV1 is the entry point. A /DATOS/TIPO of CDET hands off to
' generarConsultaDetallada. Code 50 builds a list of rows through generarTxt1 and writes it with
' escribirExcel. Any other code walks a DPLANTILLA template, emitting either a text record or a
' ROW element per item. Every workbook produced gets one sheet named Log whose first row holds
' headers, and the class-level gsIdKatios keys the loan and person lookups.
Imports System.IO
Imports System.IO.File
Imports System.Xml
Imports PrisaDex
Imports PrisaDex.KatiosEntidades
Imports Trace
Imports WE7EnCLV
Imports ElraZo
Imports KTSAccesoDatos
Imports OfficeOpenXml
Imports wnvhtmltopdf.HTMLtoPDF
Imports wnvhtmltopdf
Imports wnvpdfmerge.PDFMerge
Imports System.Data
Imports System.Xml.XPath

Partial Public Class FRNKatios
#Region "VariablesGlobales"
#End Region

    ''' <summary>
    ''' Fills excel with a header row, then one row per installment for each loan of gsIdKatios
    ''' whose Ctivo and Producto match the request. Installment data comes from a SpreadsheetML note
    ''' stored per product under Notas\&lt;id&gt;\&lt;product&gt;.xml. Debtor and associate details
    ''' come from the person lookups. Because valores is ByRef, the caller's variable ends pointing
    ''' at the last row added.
    ''' </summary>
    Public Sub generarTxt1(ByRef valores As List(Of String), ByRef excel As List(Of Object), xml As XmlDocument)
        Dim prestamos As XmlDocument = New XmlDocument
        prestamos = get_PrestamoxPersona(gsIdKatios, "N")
        Dim prod As String = ""
        Dim plazo As Integer = 0
        Dim templateDoc As New XmlDocument
        Dim nodeTemplate As XmlNode
        Dim tag As String = ""
        Dim tagn As String = ""
        Dim ctivo As String = ""
        Dim tprod As String = ""

        ' A missing Ctivo or Producto node leaves an empty string, and the loan filter below
        ' compares against that value.
        If Not xml.SelectSingleNode("/RESPUESTA/Ctivo") Is Nothing Then
            ctivo = xml.SelectSingleNode("/RESPUESTA/Ctivo").InnerText
        End If
        If Not xml.SelectSingleNode("/RESPUESTA/Producto") Is Nothing Then
            tprod = xml.SelectSingleNode("/RESPUESTA/Producto").InnerText
        End If

        ' The header goes in first so it becomes row 1 of the sheet; its 18 labels line up by
        ' position with the 18 values each installment row adds.
        valores = New List(Of String)

        valores.Add("NoCuota")
        valores.Add("FechaCheque")
        valores.Add("NoTit")
        valores.Add("FechaEmicion")
        valores.Add("FechaCheque")
        valores.Add("dias")
        valores.Add("VAnualidad")
        valores.Add("Valor")
        valores.Add("ValorPresente")
        valores.Add("Cedula")
        valores.Add("NombrePagador")
        valores.Add("DirPagador")
        valores.Add("TelPagador")
        valores.Add("ccAsco1")
        valores.Add("nombreAsoc1")
        valores.Add("tasa")
        valores.Add("VAnualidad")
        valores.Add("tipoTit")

        excel.Add(valores)

        ' Normalises Ctivo before it is spliced into the filter: "007" becomes "7", and a missing
        ' or non-numeric value becomes "0".
        If IsNumeric(ctivo) Then
            ctivo = CInt(ctivo)
        Else
            ctivo = 0
        End If

        ' Each matching loan supplies its Descripcion as the template name and its Plazo as the
        ' number of installment rows to read; a loan with no stored template adds no rows.
        For Each nodeTemplate In prestamos.SelectNodes("/RESPUESTA/Prstms[@Ctivo = '" & ctivo & "' and @Producto='" & tprod & "']")
            prod = nodeTemplate.Attributes("Descripcion").InnerText
            plazo = nodeTemplate.Attributes("Plazo").InnerText

            Dim nombreTMP As String = String.Empty

            If aoStorage.existe("Notas\" & gsIdKatios & "\" & prod & ".xml", nombreTMP) Then
                templateDoc = aoStorage.getXML("Notas\" & gsIdKatios & "\" & prod & ".xml", nombreTMP)
                Dim xmlns As XmlNamespaceManager
                xmlns = New XmlNamespaceManager(templateDoc.NameTable)
                ' The note is Excel 2003 XML, so the ss prefix must be bound to the spreadsheet
                ' namespace before any XPath over Workbook, Worksheet and Row can match.
                xmlns.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
                ' An exception anywhere inside ends the installments of the current loan only;
                ' rows already added stay, and the outer loop moves on to the next loan.
                Try
                    For ii As Integer = 1 To plazo
                        Dim fila As XmlNode
                        ' Rows are taken by index from 1 to Plazo, so row 0 of the Titulos sheet
                        ' is never read. When Plazo exceeds the rows present, the list indexer
                        ' yields Nothing and that installment is skipped.
                        fila = templateDoc.SelectNodes("/ss:Workbook/ss:Worksheet[@ss:Name='Titulos']/ss:Table/ss:Row", xmlns)(ii)
                        Dim nit As String = ""
                        Dim fVenc As String = ""
                        Dim vnominal As String = ""
                        Dim fven As String = ""
                        Dim fvalor As String = ""
                        Dim vpagar As String = ""
                        Dim docDeudor As String = ""
                        Dim interesTMP As String = ""
                        Dim pNatu As New PNatural
                        Dim pJurid As New PJuridica
                        Dim nomb As String = ""
                        Dim dir As String = ""
                        Dim cel As String = ""

                        Dim asoc As New PNatural
                        Dim asocJ As New PJuridica
                        Dim nombAso As String = ""
                        Dim docAso As String = ""
                        Dim nodeTitulos As XmlNode = templateDoc.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Presentacion']/ss:Table", xmlns)
                        If Not (nodeTitulos Is Nothing) Then
                            ' Requires the Presentacion table's ninth child to have a second child
                            ' whose text is an integer; otherwise this throws and the catch stops
                            ' this loan's rows.
                            Dim ticket As Integer = CInt(nodeTitulos.ChildNodes(8).ChildNodes(1).ChildNodes(0).InnerText)
                            If Not fila Is Nothing Then
                                ' Cells are read by position: column 0 feeds nit, 1 fven, 2 fVenc,
                                ' 7 vnominal, 8 fvalor and 9 vpagar. An empty cell leaves its
                                ' field as an empty string, and the dates are parsed by CDate
                                ' under the current culture.
                                If fila.ChildNodes(0).HasChildNodes Then
                                    nit = fila.ChildNodes(0).ChildNodes(0).InnerText
                                End If

                                If fila.ChildNodes(2).HasChildNodes Then
                                    fVenc = CDate(fila.ChildNodes(2).ChildNodes(0).InnerText).ToString("dd/MM/yyyy")
                                End If

                                If fila.ChildNodes(7).HasChildNodes Then
                                    vnominal = fila.ChildNodes(7).ChildNodes(0).InnerText
                                End If

                                If fila.ChildNodes(1).HasChildNodes Then
                                    fven = CDate(fila.ChildNodes(1).ChildNodes(0).InnerText).ToString("dd/MM/yyyy")
                                End If

                                If fila.ChildNodes(8).HasChildNodes Then
                                    fvalor = fila.ChildNodes(8).ChildNodes(0).InnerText
                                End If

                                If fila.ChildNodes(9).HasChildNodes Then
                                    vpagar = fila.ChildNodes(9).ChildNodes(0).InnerText
                                End If

                                ' NDoc and Interes come from the loan record, not the sheet, so
                                ' they repeat in every installment row of that loan.
                                docDeudor = nodeTemplate.Attributes("NDoc").InnerText
                                interesTMP = nodeTemplate.Attributes("Interes").InnerText

                                ' TDoc 1 selects the natural-person lookup keyed "1-<NDoc>"; any
                                ' other TDoc uses the juridical lookup keyed "3-<NDoc>". Only the
                                ' first address line is used, and it stays empty when the person
                                ' has no addresses.
                                If nodeTemplate.Attributes("TDoc").InnerText.Trim = "1" Then
                                    pNatu = empresa_getPersonaNGeneral("1-" & docDeudor, gsIdKatios)
                                    nomb = pNatu.Nombre
                                    If pNatu.Direcciones.Count > 0 Then
                                        dir = pNatu.Direcciones(0).Linea1
                                    End If
                                    cel = pNatu.Celular
                                Else
                                    pJurid = empresa_getPersonaJGeneral("3-" & docDeudor, gsIdKatios)
                                    nomb = pJurid.Nombre
                                    If pJurid.Direcciones.Count > 0 Then
                                        dir = pJurid.Direcciones(0).Linea1
                                    End If
                                    cel = pJurid.Celular
                                End If


                                ' For the associate, the type is the text before the first hyphen
                                ' of Asociado1 and the whole attribute is the key; for example
                                ' "1-123" goes to the natural-person lookup.
                                If CStr(nodeTemplate.Attributes("Asociado1").InnerText.Split("-").GetValue(0)).Trim = "1" Then
                                    asoc = empresa_getPersonaNGeneral(nodeTemplate.Attributes("Asociado1").InnerText, gsIdKatios)
                                    nombAso = asoc.Nombre
                                    docAso = asoc.NoDoc
                                Else
                                    asocJ = empresa_getPersonaJGeneral(nodeTemplate.Attributes("Asociado1").InnerText, gsIdKatios)
                                    nombAso = asocJ.Nombre
                                    docAso = asocJ.NoDoc
                                End If

                                ' A fresh list is needed per installment because excel keeps the
                                ' reference; reusing one list would make every row show the last
                                ' installment.
                                valores = New List(Of String)

                                valores.Add(nit)
                                valores.Add(fVenc)
                                valores.Add(vnominal)
                                valores.Add(fven)
                                valores.Add(fVenc)

                                Dim dias As Integer
                                Try
                                    ' The dates were formatted dd/MM/yyyy and are parsed again
                                    ' with that same format; an unparsable pair writes 0 days.
                                    dias = DateAndTime.DateDiff(DateInterval.Day, DateTime.ParseExact(fven, "dd/MM/yyyy", System.Globalization.CultureInfo.CurrentCulture), DateTime.ParseExact(fVenc, "dd/MM/yyyy", System.Globalization.CultureInfo.CurrentCulture))
                                    valores.Add(CStr(dias))
                                Catch ex As Exception
                                    valores.Add(CStr(0))
                                End Try

                                Dim plazos As Double
                                Try
                                    ' Term in years on a 365-day basis: 90 days gives about
                                    ' 0.2466. When the date parse failed, dias keeps its default
                                    ' of 0 and so does this term.
                                    plazos = (dias / 365)
                                    valores.Add(CStr(plazos))
                                Catch ex As Exception
                                    valores.Add(CStr(0))
                                End Try

                                ' Interes is compounded twelve times into an annual rate; for
                                ' example, 2 gives 1.02^12 - 1 ≈ 0.2682. A non-numeric Interes
                                ' makes CDbl throw, ending this loan's rows.
                                Dim tasaConv As Double
                                tasaConv = 1 + (CDbl(interesTMP) / 100)
                                tasaConv = CDbl(tasaConv ^ 12) - 1

                                Dim VPesent As Decimal
                                Try
                                    ' Discounts the rounded fvalor at that rate over dias/365
                                    ' years with no periodic payment; PV is negative for a
                                    ' positive future value, hence the sign flip. Example:
                                    ' 1,000,000 at 0.2682 over 365 days gives about 788,493. On
                                    ' failure VPesent stays 0.
                                    VPesent = Math.Round(Financial.PV(tasaConv, (dias / 365), 0, Math.Round(CDbl(fvalor), 0)) * -1, 0)
                                Catch ex As Exception
                                End Try

                                ' Math.Round defaults to half-to-even, so 2.5 becomes 2 and 3.5
                                ' becomes 4. The rounded number is stored in the row as text.
                                valores.Add(Math.Round(CDbl(fvalor), 0))
                                valores.Add(VPesent)

                                valores.Add(docDeudor)
                                valores.Add(nomb)
                                valores.Add(dir)
                                valores.Add(cel)
                                valores.Add(docAso)
                                valores.Add(nombAso)

                                valores.Add(interesTMP)
                                ' Closes the row with the raw Interes, a fixed 365-day basis and
                                ' vpagar, which brings the count to the 18 header columns.
                                valores.Add("365")
                                valores.Add(vpagar)
                                excel.Add(valores)
                            End If
                        End If
                    Next
                Catch ex As Exception

                End Try
            End If
        Next

    End Sub

    ''' <summary>
    ''' Produces the output for one template code and returns RESPUESTA with ERROR 0 and LISTA
    ''' naming the file. iTipoArchivo 1 writes text records through procesarRegistro and 2 writes a
    ''' workbook; any other value returns an empty XmlDocument. Code 50 always writes a workbook,
    ''' whatever iTipoArchivo is. A CDET request returns generarConsultaDetallada's result as is,
    ''' Nothing included.
    ''' </summary>
    Public Function CargarPlantillaV1(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode, sNombre As String, sPathBase As String) As XmlDocument
        Dim ixRetorno As New XmlDocument
        Dim bGeneroCodigo As Boolean = True
        Dim valores As New List(Of String)
        Dim bgeneroXls As Boolean = False
        Dim excel As New List(Of Object)

        Dim ixNodeTotales As XmlNode = ixTotales.SelectSingleNode("PRESTAMOS")
        Dim sNombreArchivo As String = String.Empty
        Dim sNombreArchivoExcel As String = String.Empty
        Dim ixRetornoCod As New XmlDocument
        ' Detailed-query mode needs a /DATOS/TIPO node whose text is exactly CDET; a missing node
        ' or any other text gives 0.
        Dim iConsultaDetallada As Integer = If(ixTotales.SelectSingleNode("/DATOS/TIPO") Is Nothing, 0, If(ixTotales.SelectSingleNode("/DATOS/TIPO").InnerText = "CDET", 1, 0))

        If iConsultaDetallada = 1 Then
            Return generarConsultaDetallada(ixTotales, sNombre)
        ElseIf Codigo = "50" Then
            generarTxt1(valores, excel, ixTotales)
            bgeneroXls = True
            sNombreArchivoExcel = sNombre & ".xlsx"
            sNombreArchivo = sNombre & ".xlsx"
        Else
            Dim sRetCod As String = "<RESPUESTA>"

            ' RAIZ on the template node is an XPath over ixTotales. Each node it selects becomes
            ' one output record, and each DPLANTILLA child describes one column.
            For Each ixNode As XmlNode In ixTotales.SelectNodes(xNodePlantilla.Attributes.GetNamedItem("RAIZ").Value)
                valores = New List(Of String)
                Dim FValor As New List(Of String)
                Dim sBuf As String = String.Empty
                sBuf = "<ROW"
                Dim xNodeLinea As XmlNode

                ' Columns are fetched by POSICION from 1 to the number of DPLANTILLA children, so
                ' positions must be contiguous; with a gap, SelectSingleNode returns Nothing and
                ' the attribute read throws.
                For i As Integer = 1 To xNodePlantilla.SelectNodes("DPLANTILLA").Count
                    xNodeLinea = xNodePlantilla.SelectSingleNode("DPLANTILLA[@POSICION='" & i & "']")
                    If bGeneroCodigo Then
                        FValor.Add(xNodeLinea.Attributes.GetNamedItem("ENCABEZADO").Value)
                        ' ENCABEZADO becomes an attribute name of ROW, and values go escaped
                        ' between single quotes, so LoadXml at the end needs valid XML names.
                        sBuf = sBuf & " " & xNodeLinea.Attributes.GetNamedItem("ENCABEZADO").Value & "='"
                    End If
                    Dim sXpath As String = xNodeLinea.Attributes.GetNamedItem("XPATH").Value
                    ' An XPATH of the form FIJO/<text> emits the text after the first slash as a
                    ' constant, identical for every record.
                    If sXpath.StartsWith("FIJO") Then
                        valores.Add((sXpath.Split("/").GetValue(1)))
                        sBuf = sBuf & System.Security.SecurityElement.Escape(Trim((sXpath.Split("/").GetValue(1))))

                    Else
                        If Not ixNode.SelectSingleNode(sXpath) Is Nothing Then
                            ' Numbers are tested before dates, so numeric text is never
                            ' reformatted as a date. Only the listed amount fields are rounded to
                            ' whole units, half-to-even, so 1234.5 becomes 1234; other numbers
                            ' pass through unchanged.
                            If IsNumeric(ixNode.SelectSingleNode(sXpath).InnerText) Then
                                If (sXpath.Equals("//@Valor")) OrElse (sXpath.Equals("@Valor")) OrElse (sXpath.Equals("@Interes")) OrElse (sXpath.Equals("@XMil")) OrElse (sXpath.Equals("@VDesembolso")) Then
                                    valores.Add(CLng(Math.Round(CDbl(ixNode.SelectSingleNode(sXpath).InnerText), 0)))
                                    sBuf = sBuf & CLng(Math.Round(CDbl(ixNode.SelectSingleNode(sXpath).InnerText), 0))
                                Else
                                    valores.Add(ixNode.SelectSingleNode(sXpath).InnerText)
                                    sBuf = sBuf & System.Security.SecurityElement.Escape(Trim(ixNode.SelectSingleNode(sXpath).InnerText))

                                End If

                            ElseIf IsDate(ixNode.SelectSingleNode(sXpath).InnerText) Then
                                ' Date-like text is parsed by CDate under the current culture and
                                ' re-emitted as dd/MM/yyyy.
                                valores.Add(CDate(ixNode.SelectSingleNode(sXpath).InnerText).ToString("dd/MM/yyyy"))
                                sBuf = sBuf & CDate(ixNode.SelectSingleNode(sXpath).InnerText).ToString("dd/MM/yyyy")
                            Else
                                valores.Add(ixNode.SelectSingleNode(sXpath).InnerText)
                                sBuf = sBuf & System.Security.SecurityElement.Escape(Trim(ixNode.SelectSingleNode(sXpath).InnerText))
                            End If
                        Else
                            ' A missing node still adds an empty value to keep the column count
                            ' aligned, and its ROW attribute stays empty.
                            valores.Add(String.Empty)
                        End If
                    End If
                    sBuf = sBuf & "' "

                Next
                sBuf = sBuf & " />"
                ' Type 1 hands each finished record to procesarRegistro with the template's
                ' Separador. Type 2 only collects the ROW markup, which is parsed once after the
                ' loop.
                Select Case iTipoArchivo
                    Case "1"
                        sNombreArchivo = sNombre & ".txt"
                        procesarRegistro(valores, xNodePlantilla.Attributes.GetNamedItem("Separador").Value, Codigo, sNombre)
                    Case "2"
                        bgeneroXls = True
                        sNombreArchivoExcel = sNombre & ".xlsx"
                        sRetCod = sRetCod & sBuf
                End Select

            Next
            sRetCod = sRetCod & "</RESPUESTA>"
            ' Under type 1 no ROW was appended, so this loads an empty RESPUESTA.
            ixRetornoCod.LoadXml(sRetCod)
        End If

        If bgeneroXls Then
            Dim ds As New DataSet
            ' The old file is deleted and the FileInfo recreated so the package starts from an
            ' empty workbook, and adding the Log sheet cannot clash with an existing one.
            Dim fi As New FileInfo(sNombreArchivoExcel)
            If fi.Exists Then
                fi.Delete()
                fi = New FileInfo(sNombreArchivoExcel)
            End If
            If Codigo = "50" Then
                escribirExcel(fi, excel)
            Else
            Dim xmlRead As XmlReader
            Try
                xmlRead = New XmlTextReader(New StringReader(ixRetornoCod.OuterXml))

                ' The code's XSD, when present, types the DataSet columns before reading. If the
                ' rows fail to load that way, the catch reads them again into a schema-less
                ' DataSet whose columns are inferred as text.
                cargarSchema(ds, Codigo, sPathBase)
                ds.ReadXml(xmlRead)
            Catch ex As Exception
                ds = New DataSet
                xmlRead = New XmlTextReader(New StringReader(ixRetornoCod.OuterXml))
                ds.ReadXml(xmlRead)
            End Try

            ' Writes a copy of the ROW document under Trace, one file per code, overwriting the
            ' previous copy; this Save sits outside any Try.
            ixRetornoCod.Save(sPathBase & "\Trace\XMLPlantilla" & Codigo & ".xml")
            ' Only the first table is exported, with column names as the header row. With no table
            ' nothing is written, yet the name is still returned below.
            If ds.Tables.Count > 0 Then
                Using pck As ExcelPackage = New ExcelPackage(fi)
                    Dim ws As ExcelWorksheet = pck.Workbook.Worksheets.Add("Log")
                    ws.Cells("A1").LoadFromDataTable(ds.Tables(0), True)
                    pck.Save()
                End Using

            End If
            End If
        End If

        ' Type 1 reports sNombreArchivo, which is the .txt name except for code 50, where it is
        ' the .xlsx name; type 2 reports the workbook name.
        Select Case iTipoArchivo
            Case "1"
                ixRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sNombreArchivo & "</LISTA></RESPUESTA>")
            Case "2"
                ixRetorno.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sNombreArchivoExcel & "</LISTA></RESPUESTA>")
        End Select

        Return ixRetorno
    End Function

    ''' <summary>
    ''' Runs the stored procedure SP_PROCESO_CONSULTADETALLADA and exports its first result table to
    ''' &lt;sNombre&gt;.xlsx on a sheet named Log, returning the same RESPUESTA/LISTA shape as
    ''' CargarPlantillaV1. Returns Nothing when TIPO is not CDET, when no command is created, or on
    ''' any exception, whose message is traced.
    ''' </summary>
    Public Function generarConsultaDetallada(ixTotales As XmlDocument, sNombre As String) As XmlDocument
        Try
            we7Trace.GetInstance.escribir(1, "generarConsultaDetallada", "Entro")
            Dim iConsultaDetallada As Integer = If(ixTotales.SelectSingleNode("/DATOS/TIPO") Is Nothing, 0, If(ixTotales.SelectSingleNode("/DATOS/TIPO").InnerText = "CDET", 1, 0))

            If iConsultaDetallada = 1 Then
                Dim ixRetorno As New XmlDocument
                Dim oGsql As New GSQL(gsConexion)
                Dim registro As Long
                Dim nombre As String
                Dim parametro As New SqlClient.SqlParameter
                Dim ixRes As New XmlDocument
                Dim adsAdo As New DataSet
                Dim sNombreTmp As String = sNombre & ".xlsx"

                ' Deleting an existing file first means the package creates a new workbook instead
                ' of opening one that already has a Log sheet.
                Dim ofi As New FileInfo(sNombreTmp)
                If ofi.Exists Then
                    ofi.Delete()
                    ofi = New FileInfo(sNombreTmp)
                End If
                Dim ixBase As New XmlDocument
                ' When crearComando yields Nothing, the connection is closed and Nothing is
                ' returned before any query runs.
                Dim lcomando As SqlClient.SqlCommand = oGsql.crearComando(registro, nombre)
                If lcomando Is Nothing Then
                    oGsql.closeConnection()
                    Return Nothing
                End If

                lcomando.CommandType = CommandType.StoredProcedure
                lcomando.CommandText = "SP_PROCESO_CONSULTADETALLADA"
                we7Trace.GetInstance.escribir(1, "generarConsultaDetallada", "Inicio Ejecutar Consulta")
                ixRes = oGsql.sql_SeleccionRegistrosXMLExplicit(lcomando, registro, nombre, False)
                we7Trace.GetInstance.escribir(1, "generarConsultaDetallada", "Fin  Ejecutar Consulta")
                Dim lectorXml As XmlReader
                lectorXml = New XmlTextReader(New StringReader(ixRes.OuterXml))
                ' The result XML is read with an inferred schema, so its columns arrive as text.
                adsAdo.ReadXml(lectorXml)

                If adsAdo.Tables.Count > 0 Then
                    we7Trace.GetInstance.escribir(1, "generarConsultaDetallada", "Hay Registro en la consulta")
                    Using pck As ExcelPackage = New ExcelPackage(ofi)
                        Dim ws As ExcelWorksheet = pck.Workbook.Worksheets.Add("Log")
                        ws.Cells("A1").LoadFromDataTable(adsAdo.Tables(0), True)
                        pck.Save()
                    End Using

                Else
                    we7Trace.GetInstance.escribir(1, "generarConsultaDetallada", "##### NO Hay Registro en la consulta")
                End If
                ' The name is returned even when the query gave no table, in which case no
                ' workbook exists, since any earlier file was deleted above.
                ixBase.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA>" & sNombreTmp & "</LISTA></RESPUESTA>")
                we7Trace.GetInstance.escribir(1, "generarConsultaDetallada", "Salio: RESP:" & sNombreTmp)
                Return ixBase
            End If
        Catch ex As Exception
            we7Trace.GetInstance.escribir(1, "generarConsultaDetallada", "Error en la funcion: " & ex.Message)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes each inner list of excel as one worksheet row. Cells start at row 1, column 1 because
    ''' EPPlus indexes from 1, so the first list becomes the header. Every element must be a List(Of
    ''' String), and the values go in as text.
    ''' </summary>
    Private Sub escribirExcel(fi As FileInfo, excel As List(Of Object))
        Using pck As ExcelPackage = New ExcelPackage(fi)
            Dim ws As ExcelWorksheet = pck.Workbook.Worksheets.Add("Log")
            For r As Integer = 0 To excel.Count - 1
                Dim fila As List(Of String) = CType(excel(r), List(Of String))
                For c As Integer = 0 To fila.Count - 1
                    ws.Cells(r + 1, c + 1).Value = fila(c)
                Next
            Next
            pck.Save()
        End Using
    End Sub

    Public Sub cargarSchema(ByRef adsArchivo As DataSet, ByVal sPlantilla As String, sPathBase As String)
        Try

            ' Looks for Docs\<Idkatios>\SChemas\<code>.xsd under sPathBase. When the file is
            ' absent nothing is loaded, load errors are ignored, and the caller's later ReadXml
            ' infers the schema from the data.
            If File.Exists(sPathBase & "\Docs\" & Idkatios & "\SChemas\" & sPlantilla & ".xsd") Then
                adsArchivo.ReadXmlSchema(sPathBase & "\Docs\" & Idkatios & "\SChemas\" & sPlantilla & ".xsd")
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
