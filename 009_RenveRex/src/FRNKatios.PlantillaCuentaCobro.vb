' Turns a sale's loan data into delimited text files, and optionally Excel workbooks, by running
' it through a per-template XSLT stylesheet kept under the storage base path. CargarPlantillaV2
' drives the flow: it builds the output name from the template node, fetches the sale rows with
' empresa_getPrestamosVenta, transforms them, and splits the result into chunks of at most
' MaxNoReg records with crearchivoTxt. For Excel output it reads each chunk file back and hands
' the rows to ga_pt_escribirLineaExcel, which drives Excel through COM interop and uses
' cerrarExcel to quit it after a failure. The remaining members write single delimited lines,
' build a three-sheet workbook and clear a status column in ContaDetalle.
Imports Trace
Imports PrisaDex
Imports System.Data.SqlClient
Imports ElraZo
Imports System.Xml

Imports System.IO
Imports System.Xml.Xsl
Imports System.Net.Mail
Imports System.Threading
Imports wnvhtmltopdf
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.XPath
Imports System.Globalization
Imports System.Web
Imports System.Net.Mime.MediaTypeNames
Imports Fachada.Models
Imports Fachada.Models.Validaciones
Imports Fachada.Models.Orquestador
Imports Fachada.Models.extracto
Partial Public Class FRNKatios

#Region "Cuenta de cobro"

#Region "Plantilla"

    Public Function CargarPlantillaV2(Codigo As String, ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode) As XmlDocument

        Dim PathArchivoXML As String
        Dim oListaCampos As Array
        Dim oParamXSLT As SqlClient.SqlParameter
        Dim bError As Boolean
        Dim sNombreArchivoTXT As String
        Dim sNombreArchivoPL As String
        Dim sNombreArchivoExcel As String
        Dim sNombreArchivoCrudo As String
        Dim sNombreArchivoPlano As String
        Dim sNombreArchivo As String
        Dim iMaxNoRegistros As String
        Dim sListaCampos As String
        Dim ixRespuesta As New XmlDocument
        Dim ixArchivos As New XmlDocument
        Dim ixPlantilla As XmlDocument
        Dim iXSLTMain As XslCompiledTransform
        Dim olistaH As ArrayList
        Dim gTiempoExp As Long
        Dim op As Globales
        Dim ogsql As GSQL
        ogsql = New GSQL(Me.gsConexion)
        olistaH = New ArrayList
        Dim iMaxTotMaxFact As Integer = 0
        oParamXSLT = New SqlClient.SqlParameter
        op = Globales.getInstance
        bError = True
        ' Output goes to a per-tenant folder named after the current date in yyyyMMdd form, so
        ' each day's files are kept apart.
        Dim ruta As String = aoStorage.PathBase + "\Docs\PlantillaDC\Procesados\" + gsIdKatios + "\" + Date.Now.ToString("yyyyMMdd")
        If xNodePlantilla.Attributes.Item("NomArchivoSalida") IsNot Nothing Then
            sNombreArchivoPL = xNodePlantilla.Attributes.Item("NomArchivoSalida").InnerText
            If sNombreArchivoPL <> "" Then

                Dim lista = sNombreArchivoPL.Split({CChar("+")})
                ' The name pattern is a list of '+'-separated tokens: plain tokens are copied, a
                ' token '@Fecha_<format>' becomes the current time in that .NET format, and other
                ' '@' tokens are dropped. For example '@Fecha_yyyyMMdd+_PL07' gives the date
                ' followed by '_PL07'. Only the part after the first underscore is used as the
                ' format, so a format containing an underscore is cut short.
                For Each value As String In sNombreArchivoPL.Split({CChar("+")})
                    If value.StartsWith("@") Then
                        If value.Split({CChar("_")}).GetValue(0) = "@Fecha" Then
                            sNombreArchivo += Now.ToString(value.Split({CChar("_")}).GetValue(1))
                        End If
                    Else
                        sNombreArchivo += value
                    End If
                Next
                sNombreArchivoPL = sNombreArchivo
            End If
        End If
        If xNodePlantilla.Attributes.Item("MaxNoReg") IsNot Nothing Then
            iMaxNoRegistros = xNodePlantilla.Attributes.Item("MaxNoReg").InnerText
        End If
        If Not Directory.Exists(ruta) Then
            Directory.CreateDirectory(ruta)
        End If
        Dim listaRegistros As New List(Of Object)
        ' This is a base name; the chunk number and '.txt' are appended when each file is written,
        ' and sNombreArchivoExcel is only reported back, not written under that exact name.
        sNombreArchivoCrudo = ruta + "\" + sNombreArchivoPL
        sNombreArchivoExcel = ruta + "\" + sNombreArchivoPL + ".xlsx"
        ' The stylesheet is looked up by template code, as PL<Codigo>.xsl in the tenant's
        ' PlantillaDC folder.
        PathArchivoXML = aoStorage.PathBase + "\Docs\PlantillaDC\" + gsIdKatios + "\" & "PL" & Codigo & ".xsl"
        ixPlantilla = New XmlDocument
        iXSLTMain = New XslCompiledTransform
        Dim TipoProceso As String = xNodePlantilla.Attributes.GetNamedItem("TipoProceso").Value
        If TipoProceso = "VENTA" Then
            ixTotales = empresa_getPrestamosVenta(ixTotales.DocumentElement.SelectSingleNode("DATA[@COD='D1']/@VALOR").Value)

        ElseIf TipoProceso = "NOVEDAD" Then

            ixTotales = empresa_getPrestamosVenta(ixTotales.DocumentElement.SelectSingleNode("DATA[@COD='D1']/@VALOR").Value)
        End If
        ' Nothing here means the command could not be created. No file is written, and the
        ' response reports an error.
        If Not ixTotales Is Nothing Then

            'creamos el documento navegador a partir del xml de los totales
            Dim oPathNavigator As XPath.XPathNavigator = ixTotales.CreateNavigator
            'creamos la configuracion de la transformacion
            Dim ixsltSettings As XsltSettings = New XsltSettings(False, True)

            ' XsltSettings(False, True) turns off the XSLT document() function and allows embedded
            ' script blocks; the XmlUrlResolver resolves any xsl:include or xsl:import relative to
            ' the stylesheet path.
            iXSLTMain.Load(PathArchivoXML, ixsltSettings, New XmlUrlResolver())

            Dim oHtmlWr = New StringWriter

            'transforma el nav con el xsl
            iXSLTMain.Transform(oPathNavigator, Nothing, oHtmlWr)

            ' Every '{' in the transform output is removed before the text is split into lines.
            Dim CadenaObtenida As String = oHtmlWr.ToString.Replace("{", "")

            ' The split is on the full CRLF pair, so no entry keeps a leading LF and each record
            ' sits on its own line when written back out.
            oListaCampos = CadenaObtenida.Split(New String() {vbCrLf}, StringSplitOptions.None)
            ' The first line of the output is the header; crearchivoTxt repeats it at the top of
            ' every chunk file.
            sListaCampos = oListaCampos(0)
            For i As Integer = 1 To oListaCampos.Length - 1
                olistaH.Add(oListaCampos(i))
            Next
            ' Drops the last split entry, the text after the final CRLF, so totRegistros counts
            ' only record lines.
            olistaH.Remove(olistaH.Item(olistaH.Count - 1))
            Dim ptList As New ArrayList
            Dim totRegistros As Integer = olistaH.Count
            ' Number of chunk files, rounded up: 250 records with MaxNoReg 100 gives Ceiling(2.5)
            ' = 3 files, the last holding 50 records; with no records it is 0. iMaxNoRegistros is
            ' a string and is converted to a number for the division.
            iMaxTotMaxFact = Math.Ceiling(totRegistros / iMaxNoRegistros)

            If iMaxTotMaxFact > 1 Then
                ' ptList refers to the same list as olistaH, and crearchivoTxt takes it ByRef and
                ' removes each record it writes, so every pass picks up where the previous one
                ' stopped.
                ptList = olistaH
                For i As Double = 1 To iMaxTotMaxFact
                    Dim oFS_crudo As New FileStream(sNombreArchivoCrudo & i & ".txt", FileMode.Create)
                    Dim oSW_Crudo As New StreamWriter(oFS_crudo)
                    oSW_Crudo.Write(crearchivoTxt(ptList, sListaCampos, iMaxNoRegistros))
                    oSW_Crudo.Close()
                    oHtmlWr.Close()
                Next i
            Else
                ' With one chunk or fewer, the whole transform output, header included, is written
                ' as name1.txt.
                Dim oFS_crudo As New FileStream(sNombreArchivoCrudo + "1.txt", FileMode.Create)
                Dim oSW_Crudo As New StreamWriter(oFS_crudo)
                ' A single file gets the brace-stripped text, as the chunked files do.
                oSW_Crudo.Write(CadenaObtenida)
                oSW_Crudo.Close()
                oHtmlWr.Close()
            End If
        End If

        Select Case iTipoArchivo
            Case 2
                ' Each chunk file is read back and turned into rows for Excel; the loop does not
                ' run when iMaxTotMaxFact is 0, which is also its value when the sale data could
                ' not be read.
                For j As Double = 1 To iMaxTotMaxFact

                    listaRegistros = New List(Of Object)
                    Dim lectura As New IO.StreamReader(sNombreArchivoCrudo & j & ".txt")
                    Dim linea As String = ""
                    Do
                        Dim lista As New List(Of String)
                        linea = lectura.ReadLine
                        If linea IsNot Nothing Then
                            ' Lines are split on commas, and any value that IsDate accepts under
                            ' the current culture is rewritten as dd-MM-yyyy text.
                            For i As Integer = 0 To linea.Split(",").Length - 1

                                If IsDate(linea.Split(",")(i)) Then
                                    lista.Add(CDate(linea.Split(",")(i)).ToString("dd-MM-yyyy"))
                                Else
                                    lista.Add(linea.Split(",")(i))
                                End If
                            Next
                        Else
                            ' At end of file ReadLine returns Nothing; the loop still adds a
                            ' one-cell empty row before exiting, so every sheet ends with a blank
                            ' row.
                            lista.Add(String.Empty)
                        End If
                        listaRegistros.Add(lista)
                    Loop While linea IsNot Nothing
                    lectura.Close()

                    ' The workbook is saved as the output name plus chunk number, e.g. name1.xlsx,
                    ' in the same dated folder.
                    ga_pt_escribirLineaExcel(listaRegistros, ruta + "\" + sNombreArchivoPL & j)
                Next
            Case Else
        End Select
        ' The returned path is the base name. The files on disk carry the chunk number (name1.txt,
        ' name1.xlsx, and so on). Any other iTipoArchivo returns an empty document. ERROR is 0
        ' unless the sale data could not be read.
        If ixTotales Is Nothing Then
            ixRespuesta.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>No se pudieron obtener los datos de la venta</DESCRIPCION></RESPUESTA>")
            Return ixRespuesta
        End If
        Select Case iTipoArchivo
            Case "1"
                ' The LISTA text is a space followed by the path.
                ixRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " + sNombreArchivoCrudo + "</LISTA></RESPUESTA>")
            Case "2"
                ixRespuesta.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " + sNombreArchivoExcel + "</LISTA></RESPUESTA>")
        End Select

        Return ixRespuesta

    End Function
    ''' <summary>
    ''' Builds one chunk: the header line, then up to max records each ending in CRLF, taken from
    ''' the front of aText and removed from it. When aText runs out, reading item 0 throws and the
    ''' empty Catch skips the rest, so the last chunk is shorter: header H, records a and b, max 3
    ''' gives H, a, b on three lines and leaves aText empty.
    ''' </summary>
    Public Function crearchivoTxt(ByRef aText As ArrayList, ByVal sEncabezado As String, ByVal max As Integer) As String
        Dim str As String = String.Empty
        Dim pp As String = String.Empty
        str = sEncabezado + vbCrLf
        For i As Integer = 0 To max - 1
            Try
                str &= aText.Item(0) & vbCrLf
                pp = aText.Item(0)
                ' Remove drops the first element equal to pp, which is the item just written from
                ' index 0.
                aText.Remove(pp)
            Catch ex As Exception

            End Try

        Next

        Return str
    End Function
    ''' <summary>
    ''' Runs SP_GetPrestamosVenta for the current gsIdKatios and the given sale id and returns its
    ''' rows as XML. Returns Nothing when the command cannot be created, which CargarPlantillaV2
    ''' turns into an error response.
    ''' </summary>
    Public Function empresa_getPrestamosVenta(ByVal isCtivo As String) As XmlDocument

        Dim gi_Retorno As Long
        Dim ogl_sql As GSQL = New GSQL(Me.gsConexion)
        Dim olsql As SqlCommand
        Dim oparam As SqlClient.SqlParameter = New SqlClient.SqlParameter
        Dim oXmlDos As New XmlDocument
        Dim gs_MsgError As String

        olsql = ogl_sql.crearComando(gi_Retorno, gs_MsgError)

        If olsql Is Nothing Then
            ogl_sql.closeConnection()
            Return Nothing
        End If
        olsql.CommandType = CommandType.StoredProcedure
        olsql.CommandText = "SP_GetPrestamosVenta"
        oparam = olsql.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        oparam.Value = Me.gsIdKatios
        oparam = olsql.Parameters.Add("@IdVenta", SqlDbType.BigInt)
        ' The sale id arrives as a string and is bound to a BigInt parameter, so it is converted
        ' when the command runs.
        oparam.Value = isCtivo
        oXmlDos = ogl_sql.sql_SeleccionRegistrosXMLExplicit(olsql, gi_Retorno, gs_MsgError, False)

        Return oXmlDos

    End Function

    ''' <summary>
    ''' Joins the values into one line, with a tab when isSeparador is "TAB" and the separator text
    ''' otherwise, and appends it to sNombreA.txt through ga_pt_escribirLineaArch. Returns True, or
    ''' False when anything throws.
    ''' </summary>
    Public Function procesarRegistro(ByVal iListaValores As List(Of String), ByVal isSeparador As String, ByVal isCodigoP As String, ByVal sNombreA As String)
        Try
            Dim sLineaTxT As String = String.Empty

            For Each data As String In iListaValores

                If isSeparador = "TAB" Then
                    sLineaTxT = sLineaTxT + data & vbTab

                Else

                    sLineaTxT = sLineaTxT + data & isSeparador
                End If
            Next
            ' TrimEnd takes only the first character of the separator and removes every trailing
            ' copy, so trailing empty values vanish too: {"a","b",""} with "," gives "a,b,," and
            ' then "a,b".
            sLineaTxT = sLineaTxT.TrimEnd(CChar(If(isSeparador = "TAB", vbTab, isSeparador)))

            ga_pt_escribirLineaArch(sLineaTxT, sNombreA & ".txt")
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the rows of iListaValores, each a List(Of String), into the first sheet of a new
    ''' workbook from cell A1 and saves it as pi_sNombreArch plus ".xlsx". Returns True on success;
    ''' on any exception Excel is quit through cerrarExcel and False is returned.
    ''' </summary>
    Private Function ga_pt_escribirLineaExcel(ByVal iListaValores As List(Of Object), ByVal pi_sNombreArch As String) As Boolean

        Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Try
            Dim columna As Integer = 0
            Dim fila As Integer = 0

            Dim nColActual As Integer = 0
            Dim nFilaActual As Integer = 0

            xlApp = New Microsoft.Office.Interop.Excel.Application
            Dim xlCultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
            ' The thread culture is set to en-US only around Workbooks.Add and restored right
            ' after, so the rest of the thread keeps its own culture.
            System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            Dim xlLibros As Microsoft.Office.Interop.Excel.Workbook = xlApp.Workbooks.Add
            System.Threading.Thread.CurrentThread.CurrentCulture = xlCultureInfo
            Dim xlHojas As Microsoft.Office.Interop.Excel.Sheets = xlLibros.Worksheets
            Dim xlHoja As Microsoft.Office.Interop.Excel.Worksheet = xlHojas.Item(1)

            With xlHoja

                ' Which columns get the Excel text format "@" depends on template codes found in
                ' the file name; text format keeps values such as long numeric codes or leading
                ' zeros as written instead of converting them to numbers.
                If pi_sNombreArch.Contains("PL07") Or pi_sNombreArch.Contains("PL50") Then

                    .Columns("B:B").NumberFormat = "@"
                    .Columns("D:D").NumberFormat = "@"
                    .Columns("E:E").NumberFormat = "@"
                End If

                If pi_sNombreArch.Contains("PL04") Then
                    .Columns("B:B").NumberFormat = "@"
                    .Columns("C:C").NumberFormat = "@"
                    .Columns("I:I").NumberFormat = "@"

                End If

                If pi_sNombreArch.Contains("PL08") Then
                    .Columns("K:K").NumberFormat = "@"
                End If
                If pi_sNombreArch.Contains("PL06") Then
                    .Columns("C:C").NumberFormat = "@"
                End If
                If pi_sNombreArch.Contains("RP_00900161180") Or pi_sNombreArch.Contains("AF_00900161180") Or pi_sNombreArch.Contains("PR_00900161180") Or pi_sNombreArch.Contains("RA_00900161180") Then
                    .Columns("A:A").NumberFormat = "@"
                    .Columns("B:B").NumberFormat = "@"
                    .Columns("C:C").NumberFormat = "@"
                    .Columns("D:D").NumberFormat = "@"
                    .Columns("E:E").NumberFormat = "@"
                    .Columns("F:F").NumberFormat = "@"
                    .Columns("G:G").NumberFormat = "@"
                End If

                For nFilaActual = 0 To iListaValores.Count - 1
                    Dim listaaux As New List(Of String)
                    listaaux = iListaValores.Item(nFilaActual)

                    For nColActual = 0 To listaaux.Count - 1
                        ' Excel cells are 1-based, hence the +1 on both indexes; rows may have
                        ' different lengths.
                        .Cells(nFilaActual + 1, nColActual + 1).Value = listaaux(nColActual)
                    Next nColActual
                Next nFilaActual

                .SaveAs(pi_sNombreArch + ".xlsx")

            End With
            xlApp.Quit()
            xlApp = Nothing
            ' Pauses one second after quitting, before the caller's next chunk starts its own
            ' Excel instance.
            Thread.Sleep(1000)
            Return True


        Catch ex As Exception
            cerrarExcel(xlApp)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds a workbook with three sheets named Prestamos, Solidarios and Prendas, filled from the
    ''' three row lists in that order from cell A1, and saves it as pi_sNombreArch plus ".xlsx".
    ''' Returns True, or False after cerrarExcel.
    ''' </summary>
    Private Function ga_pt_escribirLineaExcelg(ByVal iListaValores As List(Of Object), ByVal iListaValoresS As List(Of Object), ByVal iListaValoresP As List(Of Object), ByVal pi_sNombreArch As String) As Boolean

        Dim xlApp As Microsoft.Office.Interop.Excel.Application
        Dim xlWorkBook As Microsoft.Office.Interop.Excel.Workbook
        Try
            Dim xlCultureInfo As CultureInfo

            Dim nColActual As Integer
            Dim nFilaActual As Integer

            Dim xlLibros As Microsoft.Office.Interop.Excel.Sheets
            Dim xlHoja As Microsoft.Office.Interop.Excel.Worksheet
            xlApp = New Microsoft.Office.Interop.Excel.Application
            xlApp.Visible = False
            xlCultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
            System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            xlWorkBook = xlApp.Workbooks.Add()
            System.Threading.Thread.CurrentThread.CurrentCulture = xlCultureInfo
            xlLibros = xlWorkBook.Worksheets
            xlHoja = xlLibros.Item(1)
            xlHoja.Name = "Prestamos"

            For nFilaActual = 0 To iListaValores.Count - 1
                Dim listaaux As New List(Of String)
                listaaux = iListaValores.Item(nFilaActual)
                For nColActual = 0 To listaaux.Count - 1
                    xlHoja.Cells(nFilaActual + 1, nColActual + 1).Value = listaaux(nColActual)
                Next nColActual
            Next nFilaActual

            ' Each new sheet is added after the current last one, keeping the sheets in list
            ' order.
            xlHoja = xlWorkBook.Sheets.Add(After:=xlWorkBook.Sheets(xlWorkBook.Sheets.Count), Count:=1, Type:=Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet)
            xlHoja.Name = "Solidarios"


            For nFilaActual = 0 To iListaValoresS.Count - 1
                Dim listaaux As New List(Of String)
                listaaux = iListaValoresS.Item(nFilaActual)
                For nColActual = 0 To listaaux.Count - 1
                    xlHoja.Cells(nFilaActual + 1, nColActual + 1).Value = listaaux(nColActual)
                Next nColActual
            Next nFilaActual

            xlHoja = xlWorkBook.Sheets.Add(After:=xlWorkBook.Sheets(xlWorkBook.Sheets.Count), Count:=1, Type:=Microsoft.Office.Interop.Excel.XlSheetType.xlWorksheet)
            xlHoja.Name = "Prendas"

            For nFilaActual = 0 To iListaValoresP.Count - 1
                Dim listaaux As New List(Of String)
                listaaux = iListaValoresP.Item(nFilaActual)
                For nColActual = 0 To listaaux.Count - 1
                    xlHoja.Cells(nFilaActual + 1, nColActual + 1).Value = listaaux(nColActual)
                Next nColActual
            Next nFilaActual

            ' An existing file with the same name is deleted first so the save writes a new file.
            If File.Exists(pi_sNombreArch + ".xlsx") Then
                File.Delete(pi_sNombreArch + ".xlsx")
            End If
            ' Saving from the current sheet saves the whole workbook.
            xlHoja.SaveAs(pi_sNombreArch + ".xlsx")


            xlApp.Quit()
            xlApp = Nothing
            Return True


        Catch ex As Exception
            cerrarExcel(xlApp)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Quits an Excel left running by a failure, without asking to save. A failure to quit is
    ''' ignored.
    ''' </summary>
    Private Sub cerrarExcel(ByVal objApp As Microsoft.Office.Interop.Excel.Application)
        If objApp Is Nothing Then Return
        Try
            objApp.DisplayAlerts = False
            objApp.Quit()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Clears Estado on every ContaDetalle row whose Estado equals the given project id. Returns
    ''' ERROR 0 on success, or the code and message from GSQL otherwise.
    ''' </summary>
    Public Function limpiarPartidasProyectoPago(ByVal sIdProyecto As String) As XmlDocument
        Dim gi_Retorno As Long
        Dim ssql As String
        Dim sRes As String
        Dim oxml As XmlDocument
        Dim ogsql As GSQL = New GSQL(Me.gsConexion)
        Dim gs_MsgError As String
        oxml = New XmlDocument
        ' Single quotes in the id are doubled so the value stays inside the SQL string literal.
        ssql = "UPDATE ContaDetalle SET Estado='' WHERE Estado = '" + Replace(sIdProyecto, "'", "''") + "'"
        If ogsql.SQL_EjecutaSentencia(ssql, gi_Retorno, gs_MsgError) = True Then
            sRes = "<RESPUESTA>" &
                "<ERROR>0</ERROR>" &
                "</RESPUESTA>"
            oxml.LoadXml(sRes)

            Return oxml
        Else

            sRes = "<RESPUESTA>" &
                "<ERROR>" & gi_Retorno & " </ERROR>" &
                "<DESCRIPCION>" & gs_MsgError & "</DESCRIPCION>" &
                "</RESPUESTA>"

            oxml.LoadXml(sRes)
            Return oxml
        End If

    End Function

#End Region

#End Region
    End Class
