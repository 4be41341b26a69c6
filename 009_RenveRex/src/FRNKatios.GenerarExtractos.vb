' Turns a batch job's loan list into statement PDFs and packs them into a zip under the storage
' base path, as part of the FRNKatios partial class. The job's Data1 points to a parameter
' document whose values drive one pass over the loans. Each loan is fetched, projected to the
' payment date and appended to an XML string, which is flushed to numbered batch files of up to
' 100 statements. Those files are then reopened twice: first to attach the structure built by
' PrisaDex.Extracto, then to feed generarPDFs, while oProceso.Avance is raised as loans finish.
' Everything in the job's LocalStorage folder is deleted at the end, leaving only the zip beside
' it.
Imports System.IO
Imports System.Xml
Imports PrisaDex

Partial Public Class FRNKatios

#Region "Batch"
    ''' <summary>
    ''' Returns the zip path on success. Returns an empty string when the parameters carry no
    ''' Prestamos list or a PDF batch fails. Returns Nothing if the outer Try catches an error,
    ''' because that path ends without a Return.
    ''' </summary>
    Private Function generarExtractos(ByVal TUActivo As String, ByVal UActivo As String, ByRef oProceso As ProcesosEA, Optional ByVal pathFTP As String = "") As Object
        Dim sError As String
        Dim cadenaExtractos As String
        Dim oPrestamos As XmlDocument

        Trace.we7Trace.GetInstance.escribir(0, "generarExtractos", "Entro")

        Dim procesados As Decimal
        Dim ENVMAILCLIENTE As Boolean
        Dim contador As Integer
        Dim nroArchivo As Integer
        Dim ListaPdfs As List(Of String)
        Dim avance As Long
        Dim oExtracto As PrisaDex.Extracto
        Dim porcentaje As Decimal
        Dim XSL As String
        Dim Concatenado As String
        Dim cadena As String
        Dim Email As String
        Dim FechaExpedicion As String
        Dim FechaGeneracion As String
        Dim FechaPago As String
        Dim cadenaPrestamos As String
        Dim cadenaXML As String
        Dim total As Integer
        Dim oXMLDocumentPres As XmlDocument
        Dim XMLCONTENIDO As XmlDocument
        Dim oParametros As XmlDocument
        Dim XMLExtracto As XmlDocument
        Dim OPrestamoXML As XmlDocument
        Dim oXMLDocument As XmlDocument
        Dim oDatos As XmlDocument
        Dim OPrestamoPagoXML As XmlDocument
        Dim oXMLDocumentGeneral As New XmlDocument
        Dim xmlNode1 As XmlNode
        Dim texto As String
        Dim Flags As String
        Dim Parametros As String
        Dim OdetallePres As XmlDocument
        Dim ODProductoXML As XmlDocument
        Dim XMLEmpresa As XmlDocument
        Dim XMLPrestamo As XmlDocument

        OPrestamoXML = New XmlDocument
        oXMLDocument = New XmlDocument
        contador = 0
        nroArchivo = 0
        Email = ""
        FechaPago = ""
        FechaExpedicion = ""
        FechaGeneracion = ""
        cadenaPrestamos = ""
        oDatos = New XmlDocument
        Dim XMLSalida As XmlDocument
        Dim XMLDato1 As New XmlDocument
        XSL = ""
        ' Data1 must parse as XML with a RESPUESTA root element, or LoadXml throws to the caller.
        oDatos.LoadXml(oProceso.Data1)
        XMLCONTENIDO = New XmlDocument
        oParametros = New XmlDocument
        ENVMAILCLIENTE = False
        ListaPdfs = New List(Of String)
        ' The RESPUESTA text is split on underscores and the second piece is loaded as a file name
        ' or URI. Text with no underscore throws here, outside any Try, so the exception reaches
        ' the caller.
        oParametros.Load(oDatos.SelectSingleNode("RESPUESTA").InnerXml.Split("_"c)(1))
        Concatenado = "0"

        ' Every ATR lookup is optional, and a missing ID keeps the default set above. A present
        ' Concatenado or ENVMAILCLIENTE value must be text that CBool accepts, or the conversion
        ' throws before any Try block.
        If Not oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']") Is Nothing Then
            If CBool(oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']").InnerText) Then
                Concatenado = "1"
            Else
                Concatenado = "0"
            End If
        End If
        If Not oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Email']") Is Nothing Then
            Email = oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Email']").InnerText
        End If
        If Not oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaPago']") Is Nothing Then
            FechaPago = oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaPago']").InnerText
        End If
        If Not oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaExpedicion']") Is Nothing Then
            FechaExpedicion = oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaExpedicion']").InnerText
        End If
        If Not oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaGeneracion']") Is Nothing Then
            FechaGeneracion = oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='FechaGeneracion']").InnerText
        End If
        If Not oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='XSL']") Is Nothing Then
            XSL = oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='XSL']").InnerText
        End If
        If Not oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='ENVMAILCLIENTE']") Is Nothing Then
            ENVMAILCLIENTE = CBool(oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='ENVMAILCLIENTE']").InnerText)
        End If
        ' Only the RESPUESTA child of the Prestamos attribute is kept, as its own document.
        ' Without it oPrestamos stays Nothing, and the method logs and returns an empty string
        ' further down.
        If Not oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Prestamos']") Is Nothing Then
            cadenaPrestamos = oParametros.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Prestamos']").SelectSingleNode("RESPUESTA").OuterXml
            oPrestamos = New XmlDocument
            oPrestamos.LoadXml(cadenaPrestamos)
        End If

        ' Creation errors are swallowed. If the folder really cannot be made, the first batch Save
        ' below fails and lands in the outer catch.
        Try
            Directory.CreateDirectory(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)
        Catch ex As Exception
        End Try

        Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de estructura de extractos ", "Entro")

        ' This header is later closed and saved as the IdProceso_IdProceso.xml summary file. It
        ' carries only the Concatenado flag and the optional Email, never the statements
        ' themselves.
        If Email <> "" Then
            cadenaXML = "<EXTRACTOS Concatenado=""" & Concatenado & """ Email=""" & Email & """>"
        Else
            cadenaXML = "<EXTRACTOS Concatenado=""" & Concatenado & """>"
        End If

        XMLSalida = New XmlDocument
        OPrestamoPagoXML = New XmlDocument
        oXMLDocumentPres = New XmlDocument
        procesados = 0
        If Not oPrestamos Is Nothing Then
            ' total is twice the number of PRESTAMOS groups and is also passed to generarPDFs.
            ' With 3 groups total is 6, so the third loan processed here reports 3 * 100 / 6 = 50
            ' percent. With no groups total stays 0, but then no loan reaches the division.
            total = oPrestamos.SelectNodes("RESPUESTA/PRESTAMOS").Count * 2
        End If
        oExtracto = New PrisaDex.Extracto
        XMLExtracto = New XmlDocument

        Try
            If Not oPrestamos Is Nothing Then
                ' A PRESTAMOS group can hold several Prstms loans. Each Prstms becomes one
                ' EXTRACTO and counts once toward both the batch counter and the progress.
                For Each nodoPrestamos As XmlNode In oPrestamos.SelectNodes("RESPUESTA/PRESTAMOS")
                    For Each nodoPrestamo As XmlNode In nodoPrestamos.SelectNodes("Prstms")
                        Try
                            contador += 1
                            ' cadenaExtractos starts as Nothing, which VB string concatenation
                            ' treats as empty, so the first append works without initialisation.
                            cadenaExtractos &= "<EXTRACTO>"
                            ' FGENERACION and FVENCIMIENTO both take FechaExpedicion, while
                            ' FPROYECCION takes FechaPago, all reformatted to yyyy/MM/dd. An empty
                            ' or unparseable date makes CDate throw into the per-loan catch.
                            cadenaExtractos = cadenaExtractos & "<FGENERACION>" & Format(CDate(FechaExpedicion), "yyyy/MM/dd") & "</FGENERACION>"
                            cadenaExtractos = cadenaExtractos & "<FPROYECCION>" & Format(CDate(FechaPago), "yyyy/MM/dd") & "</FPROYECCION>"
                            ' The loan is looked up by its IdPrestamo attribute. Its Ctivo header
                            ' value is used only in the trace lines.
                            OPrestamoXML = get_OPrestamoXML(nodoPrestamo.Attributes("IdPrestamo").InnerText, aoStorage.VirtualURL, "1", False, "", True)
                            Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de estructura de prestamo : " & OPrestamoXML.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText, "Entro")
                            cadenaExtractos = cadenaExtractos & "<FVENCIMIENTO>" & Format(CDate(FechaExpedicion), "yyyy/MM/dd") & "</FVENCIMIENTO>"
                            ' The payment request fixes FPG to the payment date and turns on the
                            ' EXTRACTO, AMR, AMRS and AMORTI attributes. The default flags from
                            ' getFlagsDefecto(0, False) are then appended as a FLAGS attribute.
                            Parametros = "<PARAMETROS><ATRIBUTO ID='FPG'>" & CDate(FechaPago).ToString("yyyy/MM/dd") & "</ATRIBUTO><ATRIBUTO ID='EXTRACTO'>1</ATRIBUTO><ATRIBUTO ID='AMR'>1</ATRIBUTO><ATRIBUTO ID='AMRS'>1</ATRIBUTO><ATRIBUTO ID='REF'>TERCEROS</ATRIBUTO><ATRIBUTO ID='AMORTI'>1</ATRIBUTO>"
                            Flags = getFlagsDefecto(0, False)
                            Parametros = Parametros & "<ATRIBUTO ID=""FLAGS"">" & Flags & "</ATRIBUTO>"
                            Parametros &= "</PARAMETROS>"
                            ' The payment result is reloaded as a document, and its inner XML (the
                            ' root element with its children) becomes the body of the EXTRACTO.
                            ' The later enrichment pass expects PRESTAMO/ENCABEZADO/Producto
                            ' inside it.
                            OPrestamoPagoXML.LoadXml(get_OPrestamoPagoTrxWeb(TUActivo, UActivo, aoStorage.VirtualURL, OPrestamoXML.OuterXml, Parametros).OuterXml)
                            OdetallePres = New XmlDocument
                            ODProductoXML = New XmlDocument
                            cadenaExtractos &= OPrestamoPagoXML.InnerXml
                            cadenaExtractos &= "</EXTRACTO>"
                            Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de estructura de prestamo : " & OPrestamoXML.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText, "Salio")
                        Catch ex As Exception
                            ' A failing loan is only traced. The loop moves on, and the progress
                            ' step below still counts that loan.
                            Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: Error : " & ex.Message, "Error")
                        End Try

                        If Not oProceso Is Nothing Then
                            procesados += 1
                            porcentaje = procesados * 100 / total
                            ' Avance is only ever raised. The test compares the unrounded
                            ' percentage, so 33.3 against a stored 33 still calls updateProceso,
                            ' and CInt stores 33 again.
                            If porcentaje > oProceso.Avance Then
                                oProceso.Avance = CInt(porcentaje)
                                updateProceso(oProceso)
                            End If
                        End If

                        ' Every 100 statements the text is wrapped in RESPUESTA and parsed. Each
                        ' node goes through calcularInteresesIniciales, and the result is saved as
                        ' IdProceso_N.xml, keeping the string bounded. For 250 loans this writes
                        ' _1 and _2 here, and _3 with 50 statements below.
                        If contador = 100 Then
                            oXMLDocument = New XmlDocument
                            oXMLDocument.LoadXml("<RESPUESTA>" & cadenaExtractos & "</RESPUESTA>")
                            For Each nodoExtracto As XmlNode In oXMLDocument.SelectNodes("RESPUESTA/EXTRACTO")
                                calcularInteresesIniciales(nodoExtracto)
                            Next
                            nroArchivo += 1
                            oXMLDocument.Save(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso & "_" & nroArchivo & ".xml")
                            contador = 0
                            cadenaExtractos = ""
                            oXMLDocument = Nothing
                        End If
                    Next
                Next

                ' contador is reset whenever it reaches 100, so it is always below 100 here and
                ' this final write always runs. With an exact multiple of 100, or no loans at all,
                ' it saves a file whose RESPUESTA is empty.
                If contador < 100 Then
                    oXMLDocument = New XmlDocument
                    oXMLDocument.LoadXml("<RESPUESTA>" & cadenaExtractos & "</RESPUESTA>")
                    nroArchivo += 1
                    For Each nodoExtracto As XmlNode In oXMLDocument.SelectNodes("RESPUESTA/EXTRACTO")
                        calcularInteresesIniciales(nodoExtracto)
                    Next
                    oXMLDocument.Save(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso & "_" & nroArchivo & ".xml")
                    contador = 0
                    cadenaExtractos = ""
                    oXMLDocument = Nothing
                End If

                Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de estructura para XSL Extracto", "Entro")
                ' Skipping the summary name keeps this pass on batch files only.
                For Each archivo As String In Directory.GetFiles(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)
                    If IO.Path.GetFileNameWithoutExtension(archivo) <> oProceso.IdProceso & "_" & oProceso.IdProceso Then
                        oXMLDocument = New XmlDocument
                        oXMLDocument.Load(archivo)
                        For Each nodoExtracto As XmlNode In oXMLDocument.SelectNodes("RESPUESTA/EXTRACTO")
                            XMLPrestamo = New XmlDocument
                            ' Each statement is copied into its own document so crearXMLExtracto
                            ' sees EXTRACTO as the root element. A fresh Extracto is created for
                            ' every statement.
                            XMLPrestamo.LoadXml(nodoExtracto.OuterXml)
                            oExtracto = Nothing
                            oExtracto = New PrisaDex.Extracto
                            XMLEmpresa = New XmlDocument
                            XMLEmpresa = empresa_DProductosxFondo(XMLPrestamo.SelectSingleNode("/EXTRACTO/PRESTAMO/ENCABEZADO/Producto").InnerText)
                            XMLExtracto = oExtracto.crearXMLExtracto(XMLPrestamo)
                            ' The built structure is imported and appended inside the same
                            ' EXTRACTO node. The batch file is then overwritten with the enriched
                            ' statements.
                            nodoExtracto.AppendChild(oXMLDocument.ImportNode(XMLExtracto.DocumentElement, True))
                        Next
                        oXMLDocument.Save(archivo)
                        oXMLDocument = Nothing
                    End If
                Next
                Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de estructura para XSL Extracto", "Salio")

                cadenaXML &= "</EXTRACTOS>"
                Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: cargar estructura de carpeta", "Entro")
                XMLSalida = New XmlDocument
                XMLSalida.LoadXml(cadenaXML)
                ' The summary is saved inside the job folder, so the cleanup below deletes it
                ' along with the batch files.
                XMLSalida.Save(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso & "_" & oProceso.IdProceso & ".xml")
                XMLSalida = Nothing

                ' One PDF call is made per batch file. Its EXTRACTO nodes, now enriched, are
                ' copied under a new EXTRACTOS root.
                For Each archivoExtractos As String In Directory.GetFiles(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)
                    If IO.Path.GetFileNameWithoutExtension(archivoExtractos) <> oProceso.IdProceso & "_" & oProceso.IdProceso Then
                        oXMLDocument = New XmlDocument
                        oXMLDocument.Load(archivoExtractos)
                        cadenaXML = "<EXTRACTOS>"
                        cadenaXML &= "</EXTRACTOS>"
                        XMLSalida = New XmlDocument
                        XMLSalida.LoadXml(cadenaXML)
                        For Each nodoExtracto As XmlNode In oXMLDocument.SelectNodes("RESPUESTA/EXTRACTO")
                            XMLSalida.DocumentElement.AppendChild(XMLSalida.ImportNode(nodoExtracto, True))
                        Next
                        Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de archivos ", "Entro")
                        Try
                            ' generarPDFs receives mode "2", the job, total for progress, pathFTP
                            ' and the XSL read from the parameters. The path it returns is
                            ' collected for zipping.
                            ListaPdfs.Add(generarPDFs(XMLSalida.OuterXml, "2", oProceso, total, pathFTP, XSL, False))
                        Catch ex As Exception
                            Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de archivos ", "Error : " & ex.Message)
                            ' A failure here returns an empty string at once, before the moving,
                            ' zipping and cleanup below run.
                            Return ""
                        End Try
                        Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de archivos ", "Salio")
                        XMLSalida = Nothing
                        oXMLDocument = Nothing
                    End If
                Next
                Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: cargar estructura de carpeta", "Salio")
                Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de estructura de extractos ", "Salio")
                XMLSalida = Nothing

                Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de Paquete de .zip ", "Entro")
                ' PDFs are moved into the IdProceso/IdProceso subfolder, which is the folder
                ' crearZip packs. A failed move is ignored, and that PDF is left out of the zip.
                For Each archivoPdf As String In ListaPdfs
                    If Not Directory.Exists(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso) Then
                        Directory.CreateDirectory(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso)
                    End If
                    Try
                        File.Move(archivoPdf, aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso & "/" & IO.Path.GetFileName(archivoPdf))
                    Catch ex As Exception
                    End Try
                Next

                If ListaPdfs.Count > 0 Then
                    ' Any earlier zip for the same job is removed first, so crearZip writes a new
                    ' file. crearZip reports its errors through sError.
                    If File.Exists(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & ".zip") Then
                        Try
                            File.Delete(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & ".zip")
                        Catch ex As Exception
                        End Try
                    End If
                    aoStorage.crearZip("LocalStorage/" & oProceso.IdProceso & "/" & oProceso.IdProceso, "LocalStorage/" & oProceso.IdProceso & ".zip", sError)
                    ' With at least one PDF the result is the zip's full path. Otherwise cadenaXML
                    ' keeps the last EXTRACTOS text built above.
                    cadenaXML = aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso & ".zip"
                End If
                Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de Paquete de .zip ", "Salio")

                ' Cleanup removes the batch files and the summary, then the PDF subfolder, then
                ' the job folder itself. Each delete ignores its own failure. The zip sits one
                ' level up in LocalStorage, so it survives.
                For Each archivoTemporal As String In Directory.GetFiles(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)
                    Try
                        File.Delete(archivoTemporal)
                    Catch ex As Exception
                    End Try
                Next

                For Each carpeta As String In Directory.GetDirectories(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)
                    Try
                        For Each archivoCarpeta As String In Directory.GetFiles(carpeta)
                            Try
                                File.Delete(archivoCarpeta)
                            Catch ex As Exception
                            End Try
                        Next
                        Directory.Delete(carpeta)
                    Catch ex As Exception
                    End Try
                Next

                Try
                    Directory.Delete(aoStorage.PathBase & "/LocalStorage/" & oProceso.IdProceso)
                Catch ex As Exception
                End Try

                ' The caller receives the zip path, or the EXTRACTOS text when no PDF path was
                ' gathered.
                Return cadenaXML
            End If

            ' Reached only when the parameters held no Prestamos list.
            Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de archivos ", "Error : El xml de prestamos se encuentra en vacío")
            Return ""
        Catch ex As Exception
            ' Errors from batch saving, XML parsing or the enrichment pass end here. They are
            ' traced, and the function falls through to return Nothing.
            Trace.we7Trace.GetInstance.escribir(0, "generarExtractos: generacion de archivos ", "Error : " & ex.Message)
        End Try

        ' Reached only after the outer catch, since every other path returns earlier.
        Trace.we7Trace.GetInstance.escribir(0, "generarExtractos", "Salio")
    End Function
#End Region

End Class
