' Runs report stored procedures and writes their rows as comma-separated files. CargarPlantillaV8
' reads a type code from the request XML and passes the request to one builder per code. Each
' builder defined here opens a command through GSQL and binds gsIdKatios plus filters read from
' /DATOS. It gets the result back as C1 elements of a /RESPUESTA document, flattens them into
' lines and writes them with ga_pt_escribirLineaArch. On success a small RESPUESTA document naming
' the file is returned; no command, a nonzero lRegistros or a failed write gives Nothing instead.
' A separate helper saves a Code 128 barcode image under the storage base path.
Imports System.IO
Imports System.Xml
Imports System.Math
Imports System.Security.Cryptography
Imports System.Net.Dns
Imports WE7EncCLV
Imports ElraZo.ABSStorage
Imports System.Data.SqlClient

Partial Public Class FRNKatios

#Region "GenerarArchivos"


    ''' <summary>
    ''' Función para generar el Código de Barra para las Certifiacones
    ''' </summary>
    Private Function generarBarCode(ByVal sCodigo As String)

        ' Encodes sCodigo with Code 128 set A at a custom 96 DPI; RefreshImage is called only
        ' after every setting is assigned, so the image is built from them.
        Dim LinearBarcode As New IDAutomation.Windows.Forms.LinearBarCode.Barcode
        ' C128A
        LinearBarcode.SymbologyID = IDAutomation.Windows.Forms.LinearBarCode.Symbologies.Code128a
        LinearBarcode.DataToEncode = sCodigo
        LinearBarcode.Resolution = IDAutomation.Windows.Forms.LinearBarCode.Resolutions.Custom
        LinearBarcode.ResolutionCustomDPI = 96
        ' must be at least 96
        LinearBarcode.RefreshImage()


        'Asinar la ruta para aranzar las imagenes
        Dim sDirectorio As String = "Certificacion"
        Dim sNomIMG As String = "Barcode"
        Dim sExtension As String = ".Jpeg"

        Dim iConsecutivo As Integer = 0
        ' Picks the first free file name in the Certificacion folder: Barcode.Jpeg, then Barcode1,
        ' Barcode2 and so on. Each pass strips the previous number before appending the next. For
        ' example, if Barcode.Jpeg and Barcode1.Jpeg exist, pass one gives Barcode1 and pass two
        ' replaces "1" to get Barcode2.
        While File.Exists(aoStorage.PathBase & "\" & sDirectorio & "\" & sNomIMG & sExtension)
            sNomIMG = sNomIMG.Replace(iConsecutivo, "")
            iConsecutivo = iConsecutivo + 1
            sNomIMG = sNomIMG & iConsecutivo
        End While



        ' Guardar la imagen
        LinearBarcode.SaveImageAs(aoStorage.PathBase & "\" & sDirectorio & "\" & sNomIMG & sExtension, System.Drawing.Imaging.ImageFormat.Jpeg)

        ' Returns the full path of the saved image; with no declared return type the value comes
        ' back as an Object holding that String.
        Return aoStorage.PathBase & "\" & sDirectorio & "\" & sNomIMG & sExtension

    End Function
    ''' <summary>
    ''' Chooses a builder by the /DATOS/TIPO code and returns its document unchanged. Codigo,
    ''' iTipoArchivo, xNodePlantilla and sNombre are passed through, and idProceso reaches only the
    ''' VNT and ORGC builders.
    ''' </summary>
    Public Function CargarPlantillaV8(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As XmlNode, ByVal sNombre As String, ByVal idProceso As String) As XmlDocument

        Dim xDatos As XmlDocument

        Dim isTipoMosdle As String = ""

        ' TIPO is optional; without it the code stays empty, no branch matches, and xDatos is
        ' returned still Nothing.
        If ixTotales.SelectSingleNode("/DATOS/TIPO") IsNot Nothing Then
            isTipoMosdle = ixTotales.SelectSingleNode("/DATOS/TIPO").InnerText
        End If


        If isTipoMosdle = "ATER" Then
            xDatos = archivoTercero(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre)
        ElseIf isTipoMosdle = "VNT" Then
            xDatos = interfazContable(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre, idProceso)
        ElseIf isTipoMosdle = "ORGC" Then
            xDatos = interfazOrginacion(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre, idProceso)
        ElseIf isTipoMosdle = "COSO" Then
            xDatos = consultaSolicitudes(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre)
        ElseIf isTipoMosdle = "COCA" Then
            xDatos = interfazCausales(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre)
        ElseIf isTipoMosdle = "CODE" Then
            xDatos = consultaDetallada(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre)
        ElseIf isTipoMosdle = "COVE" Then
            xDatos = consultaVto(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre)
        ElseIf isTipoMosdle = "ANCO" Then
            xDatos = analisisContabilidad(Codigo, ixTotales, iTipoArchivo, xNodePlantilla, sNombre)
        End If

        Return xDatos


    End Function

    ''' <summary>
    ''' Writes a fixed six-column CSV of person records, with one header line followed by one line
    ''' per C1 row, all sent in a single write.
    ''' </summary>
    Public Function archivoTercero(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As XmlNode, ByVal sNombre As String) As XmlDocument
        Dim xDatos As XmlDocument = New XmlDocument
        Dim lRegistros As Long
        Dim sSQL As String
        Dim isLinea As String = ""
        Dim iCont As Integer


        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim oComm As SqlClient.SqlCommand
        Dim LsparampostX As SqlParameter = New SqlClient.SqlParameter
        Dim xtablaVw As XmlDocument
        xtablaVw = New XmlDocument()
        iCont = 0

        ' When crearComando yields no command, the connection is closed and Nothing is returned
        ' before any parameter is bound.
        oComm = oGSQL.crearComando(lRegistros, sSQL)

        If oComm Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If


        oComm.Parameters.Clear()
        oComm.CommandType = CommandType.StoredProcedure
        oComm.CommandText = "SP_ARCHIVOTERCERO"

        ' FECHAI, FECHAF, CTIVOPRESTAMO and TIPOREPORTE must all exist in ixTotales, since
        ' SelectSingleNode returns Nothing for a missing node and reading InnerText then throws.
        ' Dates go to the procedure as raw text, unparsed.
        LsparampostX = oComm.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        LsparampostX.Value = Me.gsIdKatios
        LsparampostX = oComm.Parameters.Add("@FECHAI", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/FECHAI").InnerText
        LsparampostX = oComm.Parameters.Add("@FECHAF", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/FECHAF").InnerText
        LsparampostX = oComm.Parameters.Add("@CTIVO", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/CTIVOPRESTAMO").InnerText

        LsparampostX = oComm.Parameters.Add("@TIPO", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/TIPOREPORTE").InnerText


        ' Columns arrive as attributes of each C1 element, so the attribute names read below must
        ' match the procedure's column names, with spaces as underscores.
        xtablaVw = oGSQL.sql_SeleccionRegistrosXMLExplicit(oComm, lRegistros, sSQL, False)

        isLinea = String.Empty
        isLinea &= "No. DE CEDULA,APELLIDOS,NOMBRES,DIRECCION,TELEFONO,CIUDAD"
        isLinea &= vbNewLine

        ' The file is built only when lRegistros is 0 after the query; any other value returns
        ' Nothing and writes nothing.
        If lRegistros = 0 Then
            For Each xNode As XmlNode In xtablaVw.SelectNodes("/RESPUESTA/C1")
                If xNode IsNot Nothing Then

                    ' Values are not quoted, so commas are stripped to keep the columns aligned.
                    isLinea &= xNode.Attributes("No._DE_CEDULA").InnerText.Replace(",", "") & "," & xNode.Attributes("APELLIDOS").InnerText.Replace(",", "") & "," & xNode.Attributes("NOMBRES").InnerText.Replace(",", "") & "," & xNode.Attributes("DIRECCION").InnerText.Replace(",", "") & ","
                    isLinea &= xNode.Attributes("TELEFONO").InnerText.Replace(",", "") & "," & xNode.Attributes("CIUDAD").InnerText.Replace(",", "")
                    isLinea &= vbNewLine
                    iCont = iCont + 1
                End If

            Next
            If Not ga_pt_escribirLineaArch(isLinea, sNombre & ".CSV") Then Return Nothing


            ' The LISTA text starts with a space before the file name, so a consumer reading it
            ' should trim it.
            xDatos.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".CSV</LISTA></RESPUESTA>")
            Return xDatos
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Builds a CSV whose columns follow whatever the procedure returns, with a generated document
    ''' number inserted as the second column. Loans are numbered consecutively starting from the
    ''' CTIVO value.
    ''' </summary>
    Public Function interfazContable(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As XmlNode, ByVal sNombre As String, ByVal idProceso As String) As XmlDocument
        Dim xDatos As XmlDocument = New XmlDocument
        Dim lRegistros As Long
        Dim sSQL As String
        Dim dFechai As Date
        Dim dFechaf As Date

        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim oComm As SqlClient.SqlCommand
        Dim LsparampostX As SqlParameter = New SqlClient.SqlParameter
        Dim xtablaVw As XmlDocument
        xtablaVw = New XmlDocument()
        Dim iCta As Integer = 0
        Dim xSalida As String = "<RESPUESTA>"
        Dim xdata = New Xml.XmlDocument
        Dim lsTitulo As String = ""
        Dim gliValor As Double = 0
        Dim glValorDebito As Double = 0

        oComm = oGSQL.crearComando(lRegistros, sSQL)
        If oComm Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If

        Dim dtFechai As DateTime

        ' A missing or unparseable FECHAI or FECHAF falls back to today's date with no time part,
        ' so an empty request covers only today.
        If ixTotales.SelectSingleNode("/DATOS/FECHAI") IsNot Nothing AndAlso IsDate(ixTotales.SelectSingleNode("/DATOS/FECHAI").InnerText) Then
            dFechai = ixTotales.SelectSingleNode("/DATOS/FECHAI").InnerText
        Else
            dtFechai = Now
            dFechai = dtFechai.Date
        End If

        If ixTotales.SelectSingleNode("/DATOS/FECHAF") IsNot Nothing AndAlso IsDate(ixTotales.SelectSingleNode("/DATOS/FECHAF").InnerText) Then
            dFechaf = ixTotales.SelectSingleNode("/DATOS/FECHAF").InnerText
        Else
            dtFechai = Now
            dFechaf = dtFechai.Date
        End If
        ' Seeds the document counter. With CTIVO = 5, the first loan's rows get DS0005 and the
        ' next loan DS0006; without a numeric CTIVO the first loan gets DS0000.
        If ixTotales.SelectSingleNode("/DATOS/CTIVO") IsNot Nothing AndAlso IsNumeric(ixTotales.SelectSingleNode("/DATOS/CTIVO").InnerText) Then
            iCta = ixTotales.SelectSingleNode("/DATOS/CTIVO").InnerText
        End If


        oComm.CommandType = CommandType.StoredProcedure
        oComm.CommandText = "SP_INTERFAZCONTABLE"

        LsparampostX = oComm.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        LsparampostX.Value = Me.gsIdKatios
        LsparampostX = oComm.Parameters.Add("@FechaInicial", SqlDbType.Date)
        LsparampostX.Value = dFechai
        LsparampostX = oComm.Parameters.Add("@FechaFinal", SqlDbType.Date)
        LsparampostX.Value = dFechaf
        LsparampostX = oComm.Parameters.Add("@CTIVO", SqlDbType.VarChar)
        ' The procedure's @CTIVO comes from CTIVOPRESTAMO, not from the CTIVO node that seeds
        ' numbering; CTIVOPRESTAMO and TIPOREPORTE must exist or the InnerText read throws.
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/CTIVOPRESTAMO").InnerText

        LsparampostX = oComm.Parameters.Add("@TIPO", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/TIPOREPORTE").InnerText


        xtablaVw = oGSQL.sql_SeleccionRegistrosXMLExplicit(oComm, lRegistros, sSQL, False)

        If lRegistros = 0 Then
            Dim issLinea2 As String = ""
            Dim oNodo As XmlNode
            Dim xAtributo As XmlAttribute
            ' Header names come from the first row's attributes, with underscores turned into
            ' spaces and IDPRESTAMO left out. With no rows the header is just a line break.
            If xtablaVw.SelectSingleNode("/RESPUESTA/C1[1]") IsNot Nothing Then
                Dim isCampo As Integer = 0
                For Each xAtributo In xtablaVw.SelectSingleNode("/RESPUESTA/C1[1]").Attributes
                    If xAtributo.Name <> "IDPRESTAMO" Then
                        issLinea2 &= xAtributo.Name.Replace("_", " ") & ","
                    End If
                    ' The extra header cell follows the attribute at position 1, counting
                    ' IDPRESTAMO. For example, with attributes IDPRESTAMO, CLASE, FECHA the header
                    ' reads "CLASE,No Documento,FECHA,". The data rows use the same position, so
                    ' they stay aligned.
                    If isCampo = 1 Then
                        issLinea2 &= "No Documento,"
                    End If
                    isCampo = isCampo + 1
                Next
            End If
            issLinea2 = issLinea2 & vbNewLine

            Dim Idprestamo As String = ""
            ' Starting from the first row's loan means the first loan does not advance the
            ' counter; it keeps the seeded number.
            If xtablaVw.SelectSingleNode("/RESPUESTA/C1[1]/@IDPRESTAMO") IsNot Nothing Then
                Idprestamo = xtablaVw.SelectSingleNode("/RESPUESTA/C1[1]/@IDPRESTAMO").InnerText
            End If
            For Each oNodo In xtablaVw.SelectNodes("/RESPUESTA/C1")
                If oNodo IsNot Nothing Then
                    Dim iaux As Integer = 0
                    ' The counter moves only when IDPRESTAMO differs from the previous row's
                    ' value, so a loan whose rows are not consecutive gets a new number each time
                    ' it reappears. Every row must carry IDPRESTAMO.
                    If Idprestamo <> oNodo.Attributes("IDPRESTAMO").InnerText Then
                        iCta = iCta + 1
                        Idprestamo = oNodo.Attributes("IDPRESTAMO").InnerText
                    End If
                    For Each xAtributo In oNodo.Attributes
                        If xAtributo.Name <> "IDPRESTAMO" Then
                            ' Values are copied unchanged and unquoted; every cell, including the
                            ' last, is followed by a comma, matching the header's trailing comma.
                            issLinea2 &= xAtributo.InnerText & ","
                        End If
                        If iaux = 1 Then
                            ' Format pads to four digits, giving DS0007 for 7; numbers above 9999
                            ' print in full, such as DS12345.
                            issLinea2 &= "DS" & Format(iCta, "0000") & ","
                        End If
                        iaux = iaux + 1
                    Next
                    issLinea2 &= vbNewLine
                End If
            Next
            xSalida = xSalida & "</RESPUESTA>"
            xdata.LoadXml(xSalida)
            ' All lines go out in one write; if it fails, Nothing is returned and no LISTA
            ' response is built.
            If Not ga_pt_escribirLineaArch(issLinea2, sNombre & ".CSV") Then Return Nothing
            xDatos.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".CSV</LISTA></RESPUESTA>")
            Return xDatos
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Writes a fixed eight-column accounting CSV. No DOCUMENTO is the generated DS number, not a
    ''' column from the query, and IDPRESTAMO is used only to advance that number.
    ''' </summary>
    Public Function interfazOrginacion(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As XmlNode, ByVal sNombre As String, ByVal idProceso As String) As XmlDocument
        Dim xDatos As XmlDocument = New XmlDocument
        Dim lRegistros As Long
        Dim sSQL As String
        Dim dFechai As Date
        Dim dFechaf As Date

        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim oComm As SqlClient.SqlCommand
        Dim LsparampostX As SqlParameter = New SqlClient.SqlParameter
        Dim xtablaVw As XmlDocument
        xtablaVw = New XmlDocument()
        Dim iCta As Integer = 0
        Dim xSalida As String = "<RESPUESTA>"
        Dim xdata = New Xml.XmlDocument
        Dim lsTitulo As String = ""
        Dim gliValor As Double = 0
        Dim glValorDebito As Double = 0

        oComm = oGSQL.crearComando(lRegistros, sSQL)
        If oComm Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If


        Dim dtFechai As DateTime

        If ixTotales.SelectSingleNode("/DATOS/FECHAI") IsNot Nothing AndAlso IsDate(ixTotales.SelectSingleNode("/DATOS/FECHAI").InnerText) Then
            dFechai = ixTotales.SelectSingleNode("/DATOS/FECHAI").InnerText
        Else
            dtFechai = Now
            dFechai = dtFechai.Date
        End If

        If ixTotales.SelectSingleNode("/DATOS/FECHAF") IsNot Nothing AndAlso IsDate(ixTotales.SelectSingleNode("/DATOS/FECHAF").InnerText) Then
            dFechaf = ixTotales.SelectSingleNode("/DATOS/FECHAF").InnerText
        Else
            dtFechai = Now
            dFechaf = dtFechai.Date
        End If
        If ixTotales.SelectSingleNode("/DATOS/CTIVO") IsNot Nothing AndAlso IsNumeric(ixTotales.SelectSingleNode("/DATOS/CTIVO").InnerText) Then
            iCta = ixTotales.SelectSingleNode("/DATOS/CTIVO").InnerText
        End If


        oComm.CommandType = CommandType.StoredProcedure
        oComm.CommandText = "SP_ORIGINACION"

        LsparampostX = oComm.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        LsparampostX.Value = Me.gsIdKatios
        LsparampostX = oComm.Parameters.Add("@FechaInicial", SqlDbType.Date)
        LsparampostX.Value = dFechai
        LsparampostX = oComm.Parameters.Add("@FechaFinal", SqlDbType.Date)
        LsparampostX.Value = dFechaf
        LsparampostX = oComm.Parameters.Add("@CTIVO", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/CTIVOPRESTAMO").InnerText

        LsparampostX = oComm.Parameters.Add("@TIPO", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/TIPOREPORTE").InnerText


        xtablaVw = oGSQL.sql_SeleccionRegistrosXMLExplicit(oComm, lRegistros, sSQL, False)

        If lRegistros = 0 Then
            Dim issLinea2 As String = String.Empty

            ' The header has eight names and no trailing comma, while each data line ends with a
            ' comma after CONCEPTO.
            issLinea2 &= "CLASE DE DOCUMENTO,No DOCUMENTO,FECHA,CODIGO CONTABLE,VALOR DEBITO,VALOR CREDITO,TERCERO,CONCEPTO"
            issLinea2 &= vbNewLine

            Dim Idprestamo As String = ""
            If xtablaVw.SelectSingleNode("/RESPUESTA/C1[1]/@IDPRESTAMO") IsNot Nothing Then
                Idprestamo = xtablaVw.SelectSingleNode("/RESPUESTA/C1[1]/@IDPRESTAMO").InnerText
            End If
            For Each oNodo As XmlNode In xtablaVw.SelectNodes("/RESPUESTA/C1")
                If oNodo IsNot Nothing Then
                    Dim bActualiza As Boolean = (Idprestamo <> oNodo.Attributes("IDPRESTAMO").InnerText)
                    If bActualiza Then
                        iCta = iCta + 1
                        Idprestamo = oNodo.Attributes("IDPRESTAMO").InnerText
                    End If
                    ' Each row emits its class, the current DS number, then FECHA,
                    ' CODIGO_CONTABLE, VALOR_DEBITO, VALOR_CREDITO, TERCERO and CONCEPTO, so all
                    ' of those attributes must be present. A row with class X on the first loan
                    ' and CTIVO 0 starts "X,DS0000,".
                    issLinea2 &= oNodo.Attributes("CLASE_DE_DOCUMENTO").InnerText & ",DS" & Format(iCta, "0000") & "," & oNodo.Attributes("FECHA").InnerText & "," & oNodo.Attributes("CODIGO_CONTABLE").InnerText & ","
                    issLinea2 &= oNodo.Attributes("VALOR_DEBITO").InnerText & "," & oNodo.Attributes("VALOR_CREDITO").InnerText & "," & oNodo.Attributes("TERCERO").InnerText & "," & oNodo.Attributes("CONCEPTO").InnerText & ","

                    issLinea2 &= vbNewLine
                End If
            Next

            xSalida = xSalida & "</RESPUESTA>"
            xdata.LoadXml(xSalida)
            If Not ga_pt_escribirLineaArch(issLinea2, sNombre & ".CSV") Then Return Nothing
            ' The log entry is stored only after the file write succeeds, and before the response
            ' is built.
            insertLogProcesosEa(xdata.OuterXml, idProceso)
            xDatos.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".CSV</LISTA></RESPUESTA>")
            Return xDatos
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Writes a CSV whose header and columns mirror the first result row's attributes. Each line is
    ''' handed to ga_pt_escribirLineaExcelCVS as a separate list entry, and the extension is
    ''' lowercase.
    ''' </summary>
    Public Function consultaSolicitudes(ByVal Codigo As String, ByVal ixTotales As System.Xml.XmlDocument, ByVal iTipoArchivo As Integer, ByVal xNodePlantilla As XmlNode, ByVal sNombre As String) As XmlDocument
        Dim xDatos As XmlDocument = New XmlDocument
        Dim lRegistros As Long
        Dim sSQL As String
        Dim iCont As Integer


        Dim oGSQL As New GSQL(Me.gsConexion)
        Dim oComm As SqlClient.SqlCommand
        Dim LsparampostX As SqlParameter = New SqlClient.SqlParameter
        Dim xtablaVw As XmlDocument
        xtablaVw = New XmlDocument()
        iCont = 0

        oComm = oGSQL.crearComando(lRegistros, sSQL)

        If oComm Is Nothing Then
            oGSQL.closeConnection()
            Return Nothing
        End If


        oComm.Parameters.Clear()
        oComm.CommandType = CommandType.StoredProcedure
        oComm.CommandText = "SP_CONSULTASOLICITUDES"

        LsparampostX = oComm.Parameters.Add("@IDKATIOS", SqlDbType.VarChar)
        LsparampostX.Value = Me.gsIdKatios
        LsparampostX = oComm.Parameters.Add("@FECHAI", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/FECHAI").InnerText
        LsparampostX = oComm.Parameters.Add("@FECHAF", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/FECHAF").InnerText
        LsparampostX = oComm.Parameters.Add("@CTIVO", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/CTIVOPRESTAMO").InnerText

        LsparampostX = oComm.Parameters.Add("@TIPO", SqlDbType.VarChar)
        LsparampostX.Value = ixTotales.SelectSingleNode("/DATOS/TIPOREPORTE").InnerText


        xtablaVw = oGSQL.sql_SeleccionRegistrosXMLExplicit(oComm, lRegistros, sSQL, False)

        If lRegistros = 0 Then

            Dim isListatitulos As List(Of String) = New List(Of String)
            Dim ilistaRecord As List(Of Object) = New List(Of Object)
            Dim ilistaFila As List(Of Object) = New List(Of Object)
            Dim isLinea2 As String = String.Empty

            If xtablaVw.SelectSingleNode("/RESPUESTA/C1[1]") IsNot Nothing Then

                For Each xAtributo2 As XmlAttribute In xtablaVw.SelectSingleNode("/RESPUESTA/C1[1]").Attributes
                    ' "_x0020_" is how XML encodes a space inside an element or attribute name; it
                    ' is decoded first, and the remaining underscores then also become spaces.
                    isLinea2 = isLinea2 & xAtributo2.Name.Replace("_x0020_", " ").Replace("_", " ") & ","
                    isListatitulos.Add(xAtributo2.Name.Replace("_x0020_", " ").Replace("_", " "))
                Next

                ' Only the header's trailing commas are trimmed here; attribute names cannot
                ' contain commas, so exactly one is removed.
                isLinea2 = isLinea2.TrimEnd(","c)
            End If

            ilistaFila.Add(isLinea2)
            ilistaRecord.Add(isListatitulos)

            Dim xAtributo As XmlAttribute

            For Each xNode As XmlNode In xtablaVw.SelectNodes("/RESPUESTA/C1")
                isLinea2 = String.Empty

                If xNode IsNot Nothing Then
                    isListatitulos = New List(Of String)
                    For Each xAtributo In xNode.Attributes
                        ' Commas inside values are stripped so that every value stays in its own
                        ' column.
                        isLinea2 = isLinea2 & xAtributo.InnerText.Replace(",", "") & ","
                        isListatitulos.Add(xAtributo.InnerText)

                    Next
                    ' Only one trailing comma is removed, so an empty last value keeps its column.
                    ' For example, values a, b and "" build "a,b,," and end as "a,b,".
                    If isLinea2.EndsWith(",") Then isLinea2 = isLinea2.Substring(0, isLinea2.Length - 1)
                    ilistaFila.Add(isLinea2)
                    ilistaRecord.Add(isListatitulos)
                End If

            Next

            ' The list holds the header first and then one entry per row; exceptions from the
            ' writer are not caught here.
            ga_pt_escribirLineaExcelCVS(ilistaFila, sNombre)
            xDatos.LoadXml("<RESPUESTA><ERROR>0</ERROR><LISTA> " & sNombre & ".csv</LISTA></RESPUESTA>")
            Return xDatos
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Writes each list entry to the file named isNombreArchivo plus ".csv" with one
    ''' ga_pt_escribirLineaArch call per entry, in list order. No line break is added here.
    ''' </summary>
    Public Sub ga_pt_escribirLineaExcelCVS(ByVal isListaExcelCVS As List(Of Object), ByVal isNombreArchivo As String)

        Dim isLineaCSV As String
        ' A line that fails to write, or any exception while writing, is passed on to the caller.
        ' The caller then returns no response naming the file.
        Try
            ' An empty list makes no write call at all.
            For Msec As Integer = 0 To isListaExcelCVS.Count - 1

                isLineaCSV = String.Empty
                isLineaCSV = isListaExcelCVS(Msec)
                ' Entries are Objects converted to String on assignment; the IOException message
                ' is the file name that failed.
                If Not ga_pt_escribirLineaArch(isLineaCSV, isNombreArchivo & ".csv") Then Throw New IOException(isNombreArchivo & ".csv")

            Next
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception with its original stack trace.
            Throw
        End Try

    End Sub


#End Region

   End Class
