' Builds amortization statements for every loan listed in a process's parameter XML and returns
' the path of the finished package. Parameters come from a variables document whose location is
' embedded in oProceso.Data1. For each loan, the loan itself is fetched and its payment projection
' is requested, and the resulting EXTRACTO fragments are written in batches of 100 to numbered XML
' files in a per-process LocalStorage folder. Those files are then enriched with statement XML and
' passed one at a time to generarPDFs. The produced files are gathered into a subfolder and either
' merged into one PDF or zipped, depending on the Concatenado flag. Progress is pushed through
' oProceso and updateProceso, and the working folder is emptied before returning.
Imports System.IO
Imports System.Xml
Imports Winnovative.PDFMerge

Imports ElraZo
Imports PrisaDex


Partial Public Class FRNKatios

    ''' <summary>
    ''' Returns the full path of the merged PDF or zip. It returns an empty string when the
    ''' variables carry no Prestamos list or when generarPDFs throws, and Nothing when any other
    ''' exception reaches the outer catch, because the function then ends without assigning a
    ''' result. oProceso supplies Data1, IdProceso and the Avance value raised while loans are
    ''' processed; pathFTP is only forwarded to generarPDFs.
    ''' </summary>
    Private Function generarAmortizacion(TUActivo As String, UActivo As String, ByRef oProceso As ProcesosEA, Optional pathFTP As String = "") As Object

        Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion", "Entro")
        Dim oOperativoP As New XmlDocument
        Dim oPrestamo As New XmlDocument
        Dim oRespuestaNuevoPrestamoExtracto As New XmlDocument
        Dim oPDFMerge As New PDFMerge
        Dim oProductoxFondoDETALLE As XmlDocument
        Dim oResultadoPrestamos As XmlDocument

        Dim iContPaquetes As Integer = 0
        Dim iContExtractos As Integer = 0
        Dim sEmail As String = ""
        Dim sFechaPago As String = ""
        Dim sFechaExpedicion As String = ""
        Dim sFechaGeneracion As String = ""
        Dim sPrestamos As String = ""
        Dim oInfo As New XmlDocument
        Dim oRespuesta As New XmlDocument
        Dim sXSL As String = ""
        Dim sExtracto As String
        Dim aTop As String
        Dim sRutaDummyAux As String

        ' With no resolver, the load does not fetch external DTDs or entities referenced by the
        ' Data1 text.
        oInfo.XmlResolver = Nothing
        oInfo.LoadXml(oProceso.Data1)

        Dim oRespuestaProceso As New XmlDocument
        Dim oVariables As New XmlDocument
        Dim bEnvioMailCliente As Boolean = False
        Dim oListArchivosPath As New List(Of String)

        oVariables.XmlResolver = Nothing
        ' The RESPUESTA text is split on underscores and only the second segment is loaded as a
        ' path or URL: for A_B_C the document at B is read. A value with no underscore throws
        ' here, before any Try, so the exception reaches the caller.
        oVariables.Load(oInfo.SelectSingleNode("RESPUESTA").InnerXml.Split("_"c)(1))
        sExtracto = "0"
        ' Concatenado decides the final packaging: "1" merges every PDF into one file, "0" zips
        ' them. A missing attribute leaves "0", while a value CBool cannot convert throws to the
        ' caller.
        If oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']") IsNot Nothing Then
            If CBool(oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']").InnerText) Then
                sExtracto = "1"
            Else
                sExtracto = "0"
            End If

        End If
        ' Each optional parameter keeps its default when its ATR node is absent; the two dates
        ' left empty will fail to parse for every loan.
        If oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Email']") IsNot Nothing Then
            sEmail = oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Email']").InnerText
        End If

        If oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaPago']") IsNot Nothing Then
            sFechaPago = oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaPago']").InnerText
        End If
        If oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaExpedicion']") IsNot Nothing Then
            sFechaExpedicion = oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaExpedicion']").InnerText
        End If
        If oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaGeneracion']") IsNot Nothing Then
            sFechaGeneracion = oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaGeneracion']").InnerText
        End If
        If oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='XSL']") IsNot Nothing Then
            sXSL = oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='XSL']").InnerText
        End If
        If oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='ENVMAILCLIENTE']") IsNot Nothing Then
            bEnvioMailCliente = CBool(oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='ENVMAILCLIENTE']").InnerText)
        End If
        ' Only the RESPUESTA child of the Prestamos attribute is kept. If the attribute is
        ' missing, oResultadoPrestamos stays Nothing and the function takes the branch that
        ' returns an empty string.
        If oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Prestamos']") IsNot Nothing Then
            sPrestamos = oVariables.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Prestamos']").SelectSingleNode("RESPUESTA").OuterXml
            oResultadoPrestamos = New XmlDocument
            oResultadoPrestamos.XmlResolver = Nothing
            oResultadoPrestamos.LoadXml(sPrestamos)
        End If

        Try
            ' All batch files, the index file and the output subfolder live under
            ' LocalStorage/IdProceso. Creation errors are ignored, and an existing folder is left
            ' as it is.
            Directory.CreateDirectory(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)
        Catch ex As Exception

        End Try


        Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de estructura de extractos ", "Entro")
        Dim aExtractos As String

        ' The EXTRACTOS root carries the Concatenado flag and the optional Email as attributes. It
        ' is closed and saved later as the index file IdProceso_IdProceso.xml, which both file
        ' loops skip by name.
        If Not sEmail = "" Then

            aExtractos = "<EXTRACTOS Concatenado=""" & sExtracto & """ Email=""" & sEmail & """>"
        Else
            aExtractos = "<EXTRACTOS Concatenado=""" & sExtracto & """>"

        End If

        Dim oResultadoNuevoPrestamo As New XmlDocument
        Dim oRawAux As New XmlDocument
        Dim oDtrn As New XmlDocument


        Dim Avance As Decimal = 0
        Dim CantidadPrestamos As Integer
        If Not oResultadoPrestamos Is Nothing Then
            ' The progress denominator is twice the PRESTAMOS node count, while Avance grows once
            ' per Prstms child. With 4 PRESTAMOS nodes holding one Prstms each, CantidadPrestamos
            ' is 8 and this phase tops out at 50 percent. The same number is passed on to
            ' generarPDFs.
            CantidadPrestamos = oResultadoPrestamos.SelectNodes("RESPUESTA/PRESTAMOS").Count * 2
        End If

        Dim oExtracto As Extracto = New Extracto
        Dim oResultadoAux As New XmlDocument
        Try

            If Not oResultadoPrestamos Is Nothing Then
                For Each nPrestamos As XmlNode In oResultadoPrestamos.SelectNodes("RESPUESTA/PRESTAMOS")
                    For Each nPrstms As XmlNode In nPrestamos.SelectNodes("Prstms")

                        'Ciclo para generar clientes de 100 en 100
                        Try
                            ' iContPaquetes counts loans in the current batch and goes back to 0
                            ' whenever 100 of them are written to disk.
                            iContPaquetes = iContPaquetes + 1

                            ' aTop starts as Nothing, which VB concatenation treats as an empty
                            ' string, and accumulates one EXTRACTO element per loan until the
                            ' batch is flushed.
                            aTop += "<EXTRACTO>"

                            ' FGENERACION and the later FVENCIMIENTO both come from
                            ' FechaExpedicion, and FPROYECCION comes from FechaPago. The strings
                            ' are parsed with the current culture, and "/" in the format is the
                            ' culture's date separator, so the output separator can vary.
                            aTop &= "<FGENERACION>" & Format(CType(sFechaExpedicion, Date), "yyyy/MM/dd") & "</FGENERACION>"

                            aTop &= "<FPROYECCION>" & Format(CType(sFechaPago, Date), "yyyy/MM/dd") & "</FPROYECCION>"
                            oPrestamo = get_OPrestamoXML(nPrstms.Attributes("IdPrestamo").InnerText, aoStorage.VirtualURL, "1", False, "", True)
                            Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de estructura de prestamo : " & oPrestamo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText, "Entro")

                            ' For XSL values containing "25", the payment date becomes
                            ' FechaInicial plus Plazo + 1 months: a start in January with Plazo 12
                            ' gives February of the following year. The value is assigned after
                            ' FPROYECCION was written, so for this loan it only feeds the FPG
                            ' parameter, and it stays in sFechaPago for every later loan.
                            If sXSL.Contains("25") Then
                                Dim fechav As Date
                                fechav = oPrestamo.SelectSingleNode("/PRESTAMO/ENCABEZADO/FechaInicial").InnerText
                                sFechaPago = fechav.AddMonths(CType(oPrestamo.SelectSingleNode("/PRESTAMO/ENCABEZADO/Plazo").InnerText + 1, Double))
                            End If


                            aTop &= "<FVENCIMIENTO>" & Format(CDate(sFechaExpedicion), "yyyy/MM/dd") & "</FVENCIMIENTO>"
                            Dim sFlagsDefecto As String
                            ' FPG carries the payment date used for the projection, the remaining
                            ' attributes are fixed request options, and FLAGS is filled from
                            ' getFlagsDefecto.
                            Dim sParams As String = "<PARAMETROS>" &
                             "<ATRIBUTO ID='FPG'>" & CType(sFechaPago, Date).ToString("yyyy/MM/dd") & "</ATRIBUTO>" &
                             "<ATRIBUTO ID='EXTRACTO'>1</ATRIBUTO>" &
                             "<ATRIBUTO ID='AMR'>1</ATRIBUTO>" &
                             "<ATRIBUTO ID='AMRS'>1</ATRIBUTO>" &
                             "<ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO>" &
                             "<ATRIBUTO ID='AMORTI'>1</ATRIBUTO>"
                            sFlagsDefecto = getFlagsDefecto(0, False)
                            sParams &= "<ATRIBUTO ID=""FLAGS"">" & sFlagsDefecto & "</ATRIBUTO>"
                            sParams &= "</PARAMETROS>"

                            ' oRawAux is reused across loans; LoadXml replaces its previous
                            ' content with this loan's payment projection.
                            oRawAux.LoadXml(get_OPrestamoPagoTrxWeb(
                                            TUActivo, UActivo, aoStorage.VirtualURL,
                                            oPrestamo.OuterXml, sParams).OuterXml)
                            Dim oPagosExtra As New XmlDocument
                            Dim oGastosExtra As New XmlDocument

                            ' Any AmortizacionInicial element is moved out of the projection and
                            ' appended first, so inside EXTRACTO it precedes the projection root.
                            ' The document's InnerXml then adds that root with its remaining
                            ' children.
                            If Not oRawAux.DocumentElement.SelectSingleNode("AmortizacionInicial") Is Nothing Then
                                aTop += oRawAux.DocumentElement.SelectSingleNode("AmortizacionInicial").OuterXml
                                oRawAux.DocumentElement.RemoveChild(oRawAux.DocumentElement.SelectSingleNode("AmortizacionInicial"))
                            End If
                            aTop &= oRawAux.InnerXml

                            aTop &= "</EXTRACTO>"

                            Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de estructura de prestamo : " & oPrestamo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText, "Salio")

                        Catch ex As Exception
                            ' A failing loan is logged and the loop moves on, and progress is
                            ' still counted for it below.
                            Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: Error : " & ex.Message, "Error")
                        End Try
                        If Not oProceso Is Nothing Then

                            Avance += 1
                            Dim PorcentajeAvance As Decimal
                            PorcentajeAvance = (Avance * 100) / CantidadPrestamos
                            ' The stored Avance only grows, and updateProceso is called only when
                            ' the new percentage exceeds it, which keeps status writes to one per
                            ' real increase.
                            If PorcentajeAvance > oProceso.Avance Then
                                oProceso.Avance = PorcentajeAvance
                                updateProceso(oProceso)
                            End If

                        End If
                        ' A full batch of 100 loans is parsed, calcularInteresesIniciales works on
                        ' each EXTRACTO node in place, and the result is saved as IdProceso_n.xml,
                        ' with n counting from 1.
                        If iContPaquetes = 100 Then
                            oRespuestaNuevoPrestamoExtracto = New XmlDocument
                            oRespuestaNuevoPrestamoExtracto.LoadXml("<RESPUESTA>" & aTop & "</RESPUESTA>")

                            For Each nDtrn As XmlNode In oRespuestaNuevoPrestamoExtracto.SelectNodes("RESPUESTA/EXTRACTO")
                                calcularInteresesIniciales(nDtrn)
                            Next

                            iContExtractos = iContExtractos + 1

                            oRespuestaNuevoPrestamoExtracto.Save(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso & "_" & CType(iContExtractos, String) & ".xml")
                            iContPaquetes = 0

                            aTop = ""
                            oRespuestaNuevoPrestamoExtracto = Nothing
                        End If

                    Next
                Next

                ' iContPaquetes is always below 100 here, since it is reset on reaching 100, so a
                ' last file is always written. When the loan count is zero or a multiple of 100,
                ' that file holds an empty RESPUESTA.
                If iContPaquetes < 100 Then
                    oRespuestaNuevoPrestamoExtracto = New XmlDocument
                    oRespuestaNuevoPrestamoExtracto.LoadXml("<RESPUESTA>" & aTop & "</RESPUESTA>")

                    iContExtractos = iContExtractos + 1
                    For Each nDtrn As XmlNode In oRespuestaNuevoPrestamoExtracto.SelectNodes("RESPUESTA/EXTRACTO")
                        calcularInteresesIniciales(nDtrn)
                    Next
                    oRespuestaNuevoPrestamoExtracto.Save(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso & "_" & CType(iContExtractos, String) & ".xml")
                    iContPaquetes = 0

                    aTop = ""
                    oRespuestaNuevoPrestamoExtracto = Nothing
                End If

                Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de estructura para XSL Extracto", "Entro")
                ' In this first pass, each EXTRACTO is copied into its own document, turned into
                ' statement XML by Extracto.crearXMLExtracto, and the returned root is appended
                ' back under that EXTRACTO before the file is rewritten. Directory.GetFiles
                ' returns the batch files in no set order.
                For Each archivo In Directory.GetFiles(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)

                    'Ciclo para modificar archivo por archivo
                    If Not Path.GetFileNameWithoutExtension(archivo) = oProceso.IdProceso & "_" & oProceso.IdProceso Then

                        oRespuestaNuevoPrestamoExtracto = New XmlDocument
                        oRespuestaNuevoPrestamoExtracto.Load(archivo)


                        For Each nDtrn As XmlNode In oRespuestaNuevoPrestamoExtracto.SelectNodes("RESPUESTA/EXTRACTO")
                            ' The copy gives crearXMLExtracto a document whose root is EXTRACTO,
                            ' which the absolute /EXTRACTO/... path in the product lookup relies
                            ' on.
                            oDtrn = New XmlDocument
                            oDtrn.LoadXml(nDtrn.OuterXml)
                            oExtracto = Nothing
                            oExtracto = New Extracto
                            oProductoxFondoDETALLE = New XmlDocument
                            oProductoxFondoDETALLE = empresa_DProductosxFondo(oDtrn.SelectSingleNode("/EXTRACTO/PRESTAMO/ENCABEZADO/Producto").InnerText)
                            oResultadoAux = oExtracto.crearXMLExtracto(oDtrn)

                            ' ImportNode is needed because the result belongs to another
                            ' XmlDocument; appending it without importing would throw.
                            nDtrn.AppendChild(oRespuestaNuevoPrestamoExtracto.ImportNode(oResultadoAux.DocumentElement, True))

                        Next
                        oRespuestaNuevoPrestamoExtracto.Save(archivo)
                        oRespuestaNuevoPrestamoExtracto = Nothing
                    End If
                Next
                Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de estructura para XSL Extracto", "Salio")

                aExtractos &= "</EXTRACTOS>"

                'Cargando estructura en carpeta
                Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: cargar estructura de carpeta", "Entro")
                oResultadoNuevoPrestamo = New XmlDocument
                oResultadoNuevoPrestamo.LoadXml(aExtractos)
                ' The index file is written only after the first pass, so that pass never met it;
                ' the second pass still skips it by name.
                oResultadoNuevoPrestamo.Save(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso & "_" & oProceso.IdProceso & ".xml")
                oResultadoNuevoPrestamo = Nothing
                ' In the second pass, each batch file becomes one EXTRACTOS document, without the
                ' Concatenado and Email attributes, and is handed to generarPDFs with "3". Every
                ' returned path is collected for packaging.
                For Each archivo In Directory.GetFiles(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)

                    'Ciclo para modificar archivo por archivo
                    If Not Path.GetFileNameWithoutExtension(archivo) = oProceso.IdProceso & "_" & oProceso.IdProceso Then

                        oRespuestaNuevoPrestamoExtracto = New XmlDocument
                        oRespuestaNuevoPrestamoExtracto.Load(archivo)

                        aExtractos = "<EXTRACTOS>"
                        aExtractos &= "</EXTRACTOS>"

                        oResultadoNuevoPrestamo = New XmlDocument
                        oResultadoNuevoPrestamo.LoadXml(aExtractos)

                        For Each nDtrn As XmlNode In oRespuestaNuevoPrestamoExtracto.SelectNodes("RESPUESTA/EXTRACTO")

                            oResultadoNuevoPrestamo.DocumentElement.AppendChild(oResultadoNuevoPrestamo.ImportNode(nDtrn, True))

                        Next
                        Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de archivos ", "Entro")
                        Try
                            ' A failure here returns an empty string at once, leaving the batch
                            ' files and any output produced so far in LocalStorage.
                            oListArchivosPath.Add(generarPDFs(oResultadoNuevoPrestamo.OuterXml, "3", oProceso, CantidadPrestamos, pathFTP, sXSL, False))
                        Catch ex As Exception
                            Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de archivos ", "Error : " & ex.Message)
                            generarAmortizacion = ""
                            Exit Function
                        End Try
                        Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de archivos ", "Salio")
                        oResultadoNuevoPrestamo = Nothing
                        oRespuestaNuevoPrestamoExtracto = Nothing


                    End If
                Next
                Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: cargar estructura de carpeta", "Salio")

                Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de estructura de extractos ", "Salio")
                oResultadoNuevoPrestamo = Nothing

                Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de Paquete de .zip ", "Entro")

                'Traslado de archivos a carpeta del proceso
                For Each Paquete In oListArchivosPath

                    ' Every generated file is moved into the subfolder
                    ' LocalStorage/IdProceso/IdProceso. A failed move is ignored, so that file is
                    ' left out of the package.
                    If Not Directory.Exists(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso) Then
                        Directory.CreateDirectory(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso)
                    End If
                    Try
                        File.Move(Paquete, aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso & "/" & Path.GetFileName(Paquete))
                    Catch ex As Exception

                    End Try
                Next
                If oListArchivosPath.Count > 0 Then

                    ' A zip left by an earlier run of the same process is removed first, and
                    ' deletion errors are ignored.
                    If File.Exists(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & ".zip") Then
                        Try
                            File.Delete(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & ".zip")
                        Catch ex As Exception

                        End Try

                    End If
                    If CBool(sExtracto) Then
                        'Union de PDFs para cada extracto para enviar en un solo PDF
                        oPDFMerge.LicenseKey = "YOUR_PDFMERGE_LICENSE_KEY"


                        ' Each packaged file is extracted by aoStorage.extractFiles into a folder
                        ' named by joining its directory and base name with no separator: .../7/7
                        ' and out give .../7/7out, a sibling of the subfolder. Every .pdf found
                        ' there is appended to the merge in GetFiles order.
                        For Each archivoPath As String In Directory.GetFiles(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso)

                            aoStorage.extractFiles(archivoPath,
                                        Path.GetDirectoryName(archivoPath) & Path.GetFileNameWithoutExtension(archivoPath), sRutaDummyAux)
                            For Each Paquetes As String In Directory.GetFiles(Path.GetDirectoryName(archivoPath) & Path.GetFileNameWithoutExtension(archivoPath))
                                If Path.GetExtension(Paquetes) = ".pdf" Then
                                    oPDFMerge.AppendPDFFile(Paquetes)
                                End If
                            Next
                        Next

                        ' The merged PDF sits beside the process folder, named by the process id
                        ' followed by the eight-digit yyyyMMdd date, and that path becomes the
                        ' return value.
                        oPDFMerge.SaveMergedPDFToFile(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & DateTime.Now.ToString("yyyyMMdd") & ".pdf")
                        aExtractos = aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & DateTime.Now.ToString("yyyyMMdd") & ".pdf"
                    Else

                        ' Without concatenation, the subfolder is zipped into
                        ' LocalStorage/IdProceso.zip and that full path is returned.
                        aoStorage.crearZip("LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso, "LocalStorage/" & oProceso.IdProceso & ".zip", sRutaDummyAux)
                        aExtractos = aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & ".zip"

                    End If

                End If
                Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de Paquete de .zip ", "Salio")

                'Proceso de Limpieza Carpetas
                For Each uploadFiles As String In Directory.GetFiles(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)
                    Try
                        File.Delete(uploadFiles)
                    Catch ex As Exception

                    End Try

                Next


                ' Cleanup removes each subfolder's files and then the subfolder itself, including
                ' the extraction folders. Directory.Delete without recursion only succeeds on an
                ' empty folder, and every error here is ignored.
                For Each RutaProceso As String In Directory.GetDirectories(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)
                    Try
                        For Each rutaArchivo In Directory.GetFiles(RutaProceso)
                            Try
                                File.Delete(rutaArchivo)
                            Catch ex As Exception

                            End Try
                        Next

                        Directory.Delete(RutaProceso)
                    Catch ex As Exception

                    End Try

                Next
                Try
                    File.Delete(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)
                Catch ex As Exception

                End Try

                ' aExtractos now holds the path of the merged PDF or the zip rather than XML text.
                Return aExtractos
            Else
                Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de archivos ", "Error : El xml de prestamos se encuentra en vacío")
                Return ""
            End If

        Catch ex As Exception
            ' The exception is logged and swallowed. Control falls through to the end of the
            ' function, which then returns Nothing.
            Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion: generacion de archivos ", "Error : " & ex.Message)
            Exit Try
        End Try

        Trace.we7Trace.GetInstance.escribir(0, "generarAmortizacion", "Salio")
    End Function


End Class
