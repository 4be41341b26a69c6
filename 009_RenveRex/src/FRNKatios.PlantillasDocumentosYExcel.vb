' Builds output from a template node in two ways, with a helper that loads loan data from a stored
' procedure. CargarPlantillaV3 moves scanned document folders into numbered batch folders under
' DOC and zips each batch. When TipoProceso is NOVEDAD, its records come from
' empresa_getPrestamosNovedad. CargarPlantillaV4 copies an Excel template and fills header cells
' with sale data and optional bank details. Both public builders share aoStorage, gsIdKatios and
' the same "+"-separated NomArchivoSalida naming format, and both report through a RESPUESTA
' document whose ERROR is 0 or 1.
Option Explicit On

Imports System.Xml
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.IO

Imports PrisaDex
Imports ElraZo
Imports IDAutomation

Partial Public Class FRNKatios

#Region "Manipulación de Plantillas"

    ''' <summary>
    ''' Moves each record's scanned document folders into numbered batch folders under DOC and zips
    ''' a batch once it holds MaxNoReg folders, and the last batch when the records end. The status
    ''' XML reports ERROR 1 when a zip cannot be created, and ERROR 0 whenever no exception escapes.
    ''' </summary>
    Public Function CargarPlantillaV3(ByVal Codigo As String, ByVal ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode) As XmlDocument
        Dim DocLista As XmlDocument = New XmlDocument
        Dim DocRoles As XmlDocument = New XmlDocument
        Dim DocResultado As XmlDocument = New XmlDocument
        Dim xDoc As XmlDocument = Nothing
        Dim NodosDatos As XmlNodeList = Nothing


        'Limite de registros por archivo
        Dim CarpetaSalida As String
        Dim ArchivoSalida As String
        Dim PathSalida As String
        ' Holds 1 through implicit conversion and is compared later with CDbl. Without a MaxNoReg
        ' attribute, each moved folder is zipped as its own batch.
        Dim MaxNoReg As String = 1
        Dim docConfig As XmlDocument = New XmlDocument
        'Validación 2010-01-04 Inicio 
        Dim ArchivoSalidaSOLO As String = ""
        Dim sqlGSQL As GSQL = New GSQL(Me.gsConexion)
        Dim NombreArchivoSalida = 1
        Dim xNodosProductos As ArrayList = New ArrayList
        Dim realizado As Boolean = False
        Dim contarMaxNoReg As Integer = 0
        Dim fechaReporte As String = ""
        Dim pSQL As SqlParameter = New SqlParameter
        Dim aG As Globales = Globales.GetInstance
        'contador de archivos
        Dim contadorarchivos As Integer = 1
        Dim totalarchivos As Integer = 1
        Dim plantillas As XmlDocument = New XmlDocument
        Dim plantilla As XmlNode
        'retorno de las plantillas
        Dim x_rutasPlantilla As XmlDocument = New XmlDocument
        Dim entro As Boolean = True
        Dim nombreArchivoFinal As String = String.Empty

        Dim dir As String = Me.aoStorage.PathBase & "\Docs\PlantillaDC\Procesados\" & gsIdKatios & "\" & Date.Now.ToString("yyyyMMdd")


#Region "RECUPERACION DE CONFIGURACION DE LA PLANTILLA"
        ' ConfiguracionDocs must hold an XML document whose /DOCS/DOC elements give XPath
        ' expressions run against each record. A missing attribute throws here.
        docConfig.LoadXml(xNodePlantilla.Attributes("ConfiguracionDocs").Value)
#End Region

        ' Parts are split on "+". "@Fecha_fmt" appends the current time formatted with fmt, other
        ' "@" parts are dropped, and the rest are appended literally. Example:
        ' "LOTE+@Fecha_yyyyMMdd" gives "LOTE" followed by eight date digits. Only the text after
        ' the first underscore is used as the format.
        If xNodePlantilla.Attributes("NomArchivoSalida") IsNot Nothing Then
            fechaReporte = xNodePlantilla.Attributes("NomArchivoSalida").InnerText
            If fechaReporte <> "" Then
                Dim Componentes() As Object = fechaReporte.Split("+")
                Dim Partes() As String = fechaReporte.Split("+")
                For Each oParte As String In Partes
                    If oParte.StartsWith("@") Then
                        If (oParte.Split("_").GetValue(0)) = "@Fecha" Then
                            ArchivoSalidaSOLO &= Now.ToString(oParte.Split("_").GetValue(1))
                        End If
                    Else
                        ArchivoSalidaSOLO &= oParte
                    End If
                Next
            End If
        End If

        If xNodePlantilla.Attributes("MaxNoReg") IsNot Nothing Then
            MaxNoReg = xNodePlantilla.Attributes("MaxNoReg").InnerText
        End If

        If Not System.IO.Directory.Exists(dir) Then
            System.IO.Directory.CreateDirectory(dir)
        End If

        Dim RutaPlantilla = Me.aoStorage.PathBase & "\Docs\PlantillaDC\" & gsIdKatios & "\PL" & Codigo & ".xsl"
#Region "RECUPERACION DE LA PLANTILLA"
        Dim xslDoc As XmlDocument = New XmlDocument
        Dim xslt As Xsl.XslCompiledTransform = New Xsl.XslCompiledTransform

#End Region
        ' TipoProceso must be present, because GetNamedItem returns Nothing for a missing
        ' attribute and reading .Value then throws.
        Dim TipoProceso As String = xNodePlantilla.Attributes.GetNamedItem("TipoProceso").Value
        'Prueba Inicial
        If TipoProceso = "NOVEDAD" Then
            ' Replaces the caller's totals with the novelties for the id in the D1 VALOR
            ' attribute, so RAIZ below is evaluated against that result.
            ixTotales = Me.empresa_getPrestamosNovedad(ixTotales.DocumentElement.SelectSingleNode("DATA[@COD='D1']/@VALOR").Value)
        End If

        Dim contador As Integer = 1
        Dim ArchivoNombre As String = "1"
        Dim carpetatemp As String = ""
        Dim nombreProducto As String = String.Empty
        Dim nombreDocumento As String = String.Empty
        Dim carpeta As String = String.Empty
        Dim esPersona As Boolean = True
        Dim imagenDir As String = String.Empty
        ' Base name plus a three-digit batch number, e.g. "LOTE_001". The folder is created under
        ' DOC only when its first folder is moved in.
        Dim carpetaNombre As String = String.Concat(ArchivoSalidaSOLO, "_", Strings.Format(CLng(contadorarchivos), "000"))
        Dim msgerror As String = ""
        'fin de prueba
        For Each total As XmlNode In ixTotales.SelectNodes(xNodePlantilla.Attributes.GetNamedItem("RAIZ").Value)

            For Each configuracion As XmlNode In docConfig.SelectNodes("/DOCS/DOC")
                ' All five attributes read here must exist on every DOC, or .Value throws. An
                ' empty value turns that lookup off.
                If configuracion.Attributes("IDPRODUCTO").Value <> "" Then

                    If total.SelectSingleNode(configuracion.Attributes("IDPRODUCTO").Value) IsNot Nothing Then
                        nombreProducto = total.SelectSingleNode(configuracion.Attributes("IDPRODUCTO").Value).Value
                        esPersona = False
                    End If

                End If
                If configuracion.Attributes("NDOC").Value <> "" Then
                    If total.SelectSingleNode(configuracion.Attributes("NDOC").Value) IsNot Nothing Then
                        nombreDocumento = total.SelectSingleNode(configuracion.Attributes("NDOC").Value).Value
                    End If
                End If
                ' When both match, IDPRESTAMO overrides NDOC. Likewise TDOC overrides the
                ' IDPRODUCTO name, but only IDPRODUCTO switches the path to PRODUCTO.
                If configuracion.Attributes("IDPRESTAMO").Value <> "" Then
                    If total.SelectSingleNode(configuracion.Attributes("IDPRESTAMO").Value) IsNot Nothing Then
                        nombreDocumento = total.SelectSingleNode(configuracion.Attributes("IDPRESTAMO").Value).Value
                    End If
                End If
                If configuracion.Attributes("TDOC").Value <> "" Then
                    If total.SelectSingleNode(configuracion.Attributes("TDOC").Value) IsNot Nothing Then
                        nombreProducto = total.SelectSingleNode(configuracion.Attributes("TDOC").Value).Value
                    End If
                End If
                ' carpeta is not cleared with the other values at the end of the pass, so a DOC
                ' with an empty CARPETA reuses the previous DOC's folder.
                If configuracion.Attributes("CARPETA").Value <> "" Then
                    carpeta = configuracion.Attributes("CARPETA").Value
                End If
                imagenDir &= "IMAGENES\" & gsIdKatios
                If esPersona Then
                    imagenDir &= "\PERSONA\"
                Else
                    imagenDir &= "\PRODUCTO\"
                End If
                imagenDir &= nombreProducto & "\" & nombreDocumento & "\" & carpeta
                If Not Me.aoStorage.existeDirectorio("DOC\" & carpetaNombre, msgerror) Then
                    Me.aoStorage.CreateDirectory("DOC\" & carpetaNombre, msgerror)
                End If
                ' The folder is renamed on arrival to contador in five digits, e.g. 3 gives
                ' "00003". Because contador resets after each zip, numbering restarts at 00001 in
                ' every batch.
                carpetatemp = Strings.Format(CLng(contador), "00000")
                aoStorage.moveFolder(imagenDir, "DOC\" & carpetaNombre, msgerror, carpetatemp)
                ' Trace with MaxNoReg 3 and five moves: moves 1–3 fill _001, which is zipped and
                ' deleted. Moves 4–5 land in _002 as 00001 and 00002, leaving contador at 3 for
                ' the final zip after the loop.
                If contador = CDbl(MaxNoReg) Then
                    If Not Me.aoStorage.crearZip("DOC\" & carpetaNombre, "DOC\" & carpetaNombre & ".zip", msgerror) Then
                        DocResultado.LoadXml("<RESPUESTA><ERROR>1</ERROR><LISTA></LISTA></RESPUESTA>")
                        Return DocResultado
                    End If
                    Me.aoStorage.delDirectory("DOC\" & carpetaNombre & "\", msgerror)
                    contadorarchivos = contadorarchivos + 1
                    ' Advances the suffix by text replacement, e.g. "_001" becomes "_002".
                    carpetaNombre = carpetaNombre.Replace("_" & Strings.Format(CLng(contadorarchivos - 1), "000"), "_" & Strings.Format(CLng(contadorarchivos), "000"))
                    ' Set to 0 so the increment below makes the next moved folder number 1.
                    contador = 0
                End If
                ' Resets per-DOC values so the next DOC starts from the PERSONA path with empty
                ' names.
                esPersona = True
                imagenDir = String.Empty
                nombreProducto = String.Empty
                nombreDocumento = String.Empty
                contador = contador + 1
            Next
        Next
        ' A value above 1 means folders are waiting in an unzipped batch. A value of 1 means the
        ' last batch was already zipped or nothing was moved.
        If contador > 1 Then
            If Not Me.aoStorage.crearZip("DOC\" & carpetaNombre, "DOC\" & carpetaNombre & ".zip", msgerror) Then
                DocResultado.LoadXml("<RESPUESTA><ERROR>1</ERROR><LISTA></LISTA></RESPUESTA>")
                Return DocResultado
            End If
            Me.aoStorage.delDirectory("DOC\" & carpetaNombre & "\", msgerror)
        End If
        DocResultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA></LISTA></RESPUESTA>")
        Return DocResultado
    End Function

    ''' <summary>
    ''' Copies the PL11.xlsx template under a configured name and fills it through Excel. Sale data
    ''' fills header cells, and bank details come from a notes file. Returns ERROR 0 with the file
    ''' path, or ERROR 1 from the catch block.
    ''' </summary>
    Public Function CargarPlantillaV4(ByVal Codigo As String, ByVal ixTotales As XmlDocument, iTipoArchivo As Integer, xNodePlantilla As XmlNode) As XmlDocument

        Dim Resultado As XmlDocument = New XmlDocument
        Dim sNombreArchivoSalida As String
        Dim NombreEmpresa As String
        Dim Nombreplanta As String
        Dim NumCreditos As String
        Dim totCapital As String
        Dim PathSalida As String
        Dim ArchivoSalidaSOLO As String = ""
        Dim Carpeta As String
        Dim Archivo As String
        Dim objApp As Microsoft.Office.Interop.Excel.Application = Nothing


        Try


            Dim xwsDesembolsos As Microsoft.Office.Interop.Excel.Worksheet
            Dim opExcel As Microsoft.Office.Interop.Excel.Workbooks

            Dim NombreArchivoSalida As Integer = 1
            Dim sCadena As String
            Dim sCadenaBanco As String
            Dim sCadenaCTa As String
            Dim sCadenaTipoCuenta As String
            Dim sTemp() As String
            Dim NumElem As Integer
            Dim row As Integer = 1

            PathSalida = Me.aoStorage.PathBase & "\Docs\PlantillasExportacion\" & gsIdKatios

            If Not System.IO.Directory.Exists(PathSalida) Then
                System.IO.Directory.CreateDirectory(PathSalida)
            End If

            'Ubicación y nombre del archivo de salida
            If xNodePlantilla.Attributes("NomArchivoSalida") IsNot Nothing Then
                sNombreArchivoSalida = xNodePlantilla.Attributes("NomArchivoSalida").InnerText
                If sNombreArchivoSalida <> "" Then
                    Dim Componentes() As Object = sNombreArchivoSalida.Split("+")
                    Dim Partes() As String = sNombreArchivoSalida.Split("+")
                    For Each oParte As String In Partes
                        If oParte.StartsWith("@") Then
                            If (oParte.Split("_").GetValue(0)) = "@Fecha" Then
                                ArchivoSalidaSOLO &= Now.ToString(oParte.Split("_").GetValue(1))
                            End If
                        Else
                            ArchivoSalidaSOLO &= oParte
                        End If
                    Next
                    sNombreArchivoSalida = ArchivoSalidaSOLO
                End If
            End If
            ' The two-argument File.Copy does not overwrite, so producing the same name twice
            ' throws and ends in the catch block with ERROR 1. The template must already exist in
            ' that folder.
            System.IO.File.Copy(PathSalida & "\PL11.xlsx", PathSalida & "\" & sNombreArchivoSalida & ".xlsx")

            ' Excel is started late-bound from its COM class id, which requires Excel to be
            ' installed on the machine running this code.
            Dim ExcelExcelApp As Guid = New System.Guid("00024500-0000-0000-C000-000000000046")
            objApp = Activator.CreateInstance(Type.GetTypeFromCLSID(ExcelExcelApp))
            objApp.Visible = False
            ' The third argument is ReadOnly = False, so Save can write the copy. The opened
            ' workbook becomes ActiveWorkbook for every call below.
            objApp.Workbooks.Open(PathSalida & "\" & sNombreArchivoSalida & ".xlsx", , False)

            Dim xDOCPlantilla As XmlDocument = New XmlDocument

            Dim Msgerror As String = String.Empty
            Dim fechaReporte As String = ""

            ' Sale loans are loaded for the id in the D1 VALOR attribute. The result must contain
            ' RESPUESTA/PROY with a PROYD/PRES child, or the next lines throw.
            ixTotales = Me.empresa_getPrestamosVenta(ixTotales.DocumentElement.SelectSingleNode("DATA[@COD='D1']/@VALOR").Value)
            Nombreplanta = ixTotales.SelectSingleNode("RESPUESTA/PROY/PROYD/PRES").Attributes("Descripcion").InnerXml
            NombreEmpresa = ixTotales.SelectSingleNode("RESPUESTA/PROY").Attributes("Nombre").InnerXml.Replace("VENTA Fondeador", "")
            ' The last space-separated word goes to its own cell and is removed from the end of
            ' the name. A name ending in a space yields an empty word, which removes nothing.
            Dim aPalabras() As String = NombreEmpresa.Split(" ")
            Dim sUltimaPalabra As String = (aPalabras(aPalabras.Length - 1))
            ' Example: "ACME SA" splits into "ACME" and "SA", so NombreEmpresa becomes "ACME "
            ' with its trailing space kept and "SA" is written separately.
            NombreEmpresa = NombreEmpresa.Substring(0, NombreEmpresa.Length - sUltimaPalabra.Length)
            '-----Adicionando los datos generales en la hoja de Cartera 
            objApp.ActiveWorkbook.Sheets(2).Application.Cells(5, 9) = Now.ToString("dd/MM/yyyy")
            objApp.ActiveWorkbook.Sheets(2).Application.Cells(18, 3) = Nombreplanta
            objApp.ActiveWorkbook.Sheets(2).Application.Cells(8, 3) = NombreEmpresa
            objApp.ActiveWorkbook.Sheets(2).Application.Cells(10, 4) = sUltimaPalabra

            ' Bank details are optional, taken from a SpreadsheetML notes file named after the
            ' plant. Without that file, row 18 columns 5–8 keep the template's contents.
            If aoStorage.existe("Notas\" & gsIdKatios & "\" & Nombreplanta & ".xml", Msgerror) Then
                Dim xmlNotas As XmlDocument = aoStorage.getXML("Notas\" & gsIdKatios & "\" & Nombreplanta & ".xml", Msgerror)
                Dim nsmgr As XmlNamespaceManager = New XmlNamespaceManager(xmlNotas.NameTable)
                nsmgr.AddNamespace("ss", "urn:schemas-microsoft-com:office:spreadsheet")
                ' Selects the row on sheet Presentacion whose first cell's Data equals the label,
                ' then the second Data element inside a Cell of that row.
                Dim nodebanco As XmlNode = xmlNotas.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Presentacion']/ss:Table/ss:Row[ss:Cell[1]/ss:Data='Banco']/ss:Cell/ss:Data[2]", nsmgr)
                Dim nodecuenta As XmlNode = xmlNotas.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Presentacion']/ss:Table/ss:Row[ss:Cell[1]/ss:Data='No. de Cuenta']/ss:Cell/ss:Data[2]", nsmgr)
                Dim nodetipocuenta As XmlNode = xmlNotas.SelectSingleNode("/ss:Workbook/ss:Worksheet[@ss:Name='Presentacion']/ss:Table/ss:Row[ss:Cell[1]/ss:Data='Tipo de cuenta']/ss:Cell/ss:Data[2]", nsmgr)
                If Not (nodebanco Is Nothing) Then
                    objApp.ActiveWorkbook.Sheets(2).Application.Cells(18, 5) = nodebanco.InnerXml
                End If
                If Not (nodetipocuenta Is Nothing) Then
                    objApp.ActiveWorkbook.Sheets(2).Application.Cells(18, 6) = nodetipocuenta.InnerXml
                End If
                If Not (nodecuenta Is Nothing) Then
                    objApp.ActiveWorkbook.Sheets(2).Application.Cells(18, 7) = nodecuenta.InnerXml
                End If
                ' Column 8 is set to 0 only when a bank value was found, independently of the
                ' account fields.
                If Not (nodebanco Is Nothing) Then
                    objApp.ActiveWorkbook.Sheets(2).Application.Cells(18, 8) = 0
                End If

            End If
            ' The path is kept without the ".xlsx" extension, and that is the form returned in
            ' LISTA.
            Archivo = PathSalida & "\" & sNombreArchivoSalida

            objApp.ActiveWorkbook.Save()
            objApp.Quit()


            ' LISTA holds a leading space followed by the output path without extension.
            Resultado.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " + Archivo + "</LISTA></RESPUESTA>")
            Return Resultado

        Catch ex As Exception
            ' Closes and releases Excel on any failure after it starts. If the failure comes
            ' before Archivo is assigned, concatenating Nothing yields an empty string, so LISTA
            ' holds just the space.
            cerrarExcel(objApp)
            If objApp IsNot Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(objApp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objApp)
            Resultado.LoadXml("<RESPUESTA><ERROR>1</ERROR><LISTA> " + Archivo + "</LISTA></RESPUESTA>")
            Return Resultado
        End Try

    End Function

    ''' <summary>
    ''' Runs SP_GetPrestamosNovedad for the current gsIdKatios and the given sale id, and returns
    ''' the rows as XML from sql_SeleccionRegistrosXMLExplicit.
    ''' </summary>
    Public Function empresa_getPrestamosNovedad(ByVal isCtivo As String) As XmlDocument
        Dim SQL As GSQL = New GSQL(Me.gsConexion)
        Dim idEstado As Long
        Dim Parametro As SqlParameter = New SqlParameter
        Dim xRet As XmlDocument = New XmlDocument
        Dim oCommand As SqlCommand
        Dim Mensaje As String
        ' When no command can be created, the connection is closed and Nothing is returned, so
        ' callers reading the result must handle Nothing.
        oCommand = SQL.crearComando(idEstado, Mensaje)
        If (oCommand Is Nothing) Then
            SQL.closeConnection()
            Return Nothing
        End If


        oCommand.CommandType = CommandType.StoredProcedure
        oCommand.CommandText = "SP_GetPrestamosNovedad"
        Parametro = oCommand.Parameters.Add("@IdKatios", SqlDbType.VarChar)
        Parametro.Value = gsIdKatios
        Parametro = oCommand.Parameters.Add("@IdVenta", SqlDbType.BigInt)
        ' A string is bound to a BigInt parameter. Conversion happens when the command runs, so a
        ' non-numeric id fails at execution rather than here.
        Parametro.Value = isCtivo
        xRet = SQL.sql_SeleccionRegistrosXMLExplicit(oCommand, idEstado, Mensaje, False)
        Return xRet
    End Function

#End Region

End Class
