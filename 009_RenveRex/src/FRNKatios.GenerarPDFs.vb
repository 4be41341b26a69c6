' Builds PDF documents for a batch of loan records held in an XML string, then packages them as
' one merged PDF or as a zip of separate files, and returns the path of that package. generarPDFs
' picks a report page and template code by batch type, walks the certificate or extract nodes, and
' hands each node's XML to imprimir, with getXSLPath choosing the stylesheet from the product's
' document list. Files land in timestamped folders under LocalStorage through aoStorage. They are
' then merged with PDFMerge or zipped with crearZip, optionally copied under an FTP path, and
' mailed through EnviarMail or EnvioCorreos. Progress is pushed to the shared ProcesosEA object
' through updateProceso as files are processed.
Imports PrisaDex
Imports Winnovative.PDFMerge


Partial Public Class FRNKatios


#Region "Archivos"
    ''' <summary>
    ''' The return value is the merged PDF or zip path for the batch, an empty string for a
    ''' concatenated extract batch with no pathFTP, or Nothing when sDoc is empty. totalC is the
    ''' file count used for progress percentages. pathFTP may contain "@" to stand for IdKatios,
    ''' codXSL overrides the extract report, and bEnviarMailCliente is passed through to each
    ''' extract mail.
    ''' </summary>
    Private Function generarPDFs(sDoc As String, lote As String, oProceso As ProcesosEA, Optional ByVal totalC As Integer = 0, Optional ByVal pathFTP As String = "", Optional ByVal codXSL As String = "", Optional ByVal bEnviarMailCliente As Boolean = False) As String
        Dim rutaImp As String
        Dim rutaXSL As String
        Dim rutaComprimido As String
        Dim sCarpeta As String = ""
        Dim sAyuda As String = Nothing
        ' Progress starts at half of totalC, so the files handled here only fill the second half
        ' of the bar. With totalC = 10, avance begins at 5 and the first merged file reports 60
        ' percent.
        Dim avance As Decimal = totalC / 2
        Dim errorArchivos As String = Nothing
        Dim amortizado As Boolean = False
        ' Only the extract branch uses this sender, and it mails each extract PDF as soon as
        ' imprimir produces it.
        Dim oEnvioCorreos As New EnvioCorreos(IdKatios)
        Dim sRutaArchivo As String
        Dim sNombreArchivoLiquidacion As String = ""
        ' The product catalogue is read once for the whole batch. Each row's Documentos attribute
        ' holds another XML string listing the documents that product exports, and the loops below
        ' parse it for each node.
        Dim xPPdoc As Xml.XmlDocument = empresa_ProductosxFondo("")
        Dim codRep As String
        Dim nPrest As String
        Dim xDocProducto As Xml.XmlDocument


        ' lote is a String, so comparing it with the number 3 converts it numerically and needs
        ' numeric text. A batch of type 3 is rerouted to the extract branch as type 2 with
        ' amortizado set, which selects the amortization template and the 'Amortizacion' product
        ' document.
        If lote = 3 Then
            lote = 2
            amortizado = True
        End If
        ' An empty sDoc skips all work: errorArchivos is set and the method returns Nothing,
        ' because rutaComprimido is never assigned.
        If sDoc <> "" Then
            'Segun el tipo de lote
            If lote = "1" Or lote = "2" Or lote = "3" Or lote = "4" Or lote = "5" Then
                ' Certificate branch: every CERTIFICACION node becomes one PDF. The template code
                ' in rutaImp matches the default code passed to getXSLPath further down.
                If lote = "1" Or lote = "3" Or lote = "4" Then

                    If lote = "1" Then
                        rutaImp = "../site/ImpDPRE.aspx?rep=CER&xsl=00011"
                    End If
                    If lote = "3" Then
                        rutaImp = "../site/ImpDPRE.aspx?rep=CER&xsl=00013"
                    End If
                    If lote = "4" Then
                        rutaImp = "../site/ImpDPRE.aspx?rep=CER&xsl=00014"
                    End If
                    ' When this is set, all PDFs go to one Merge folder and are joined into a
                    ' single file. Otherwise each file keeps its own folder and the folders are
                    ' zipped.
                    Dim bEsConcatenado As Boolean = False

                    Dim nArchivo As Integer = 1
                    Dim xdomLote As New Xml.XmlDocument
                    xdomLote.LoadXml(sDoc)

                    'Buscamos un archivo concatenado
                    If Not xdomLote.SelectSingleNode("*/@Concatenado") Is Nothing AndAlso xdomLote.SelectSingleNode("*/@Concatenado").InnerText.Trim = "1" Then
                        bEsConcatenado = True
                    End If

                    'Buscamos email
                    If Not xdomLote.SelectSingleNode("*/@Email") Is Nothing AndAlso xdomLote.SelectSingleNode("*/@Email").InnerText.Trim <> "" Then
                        ' A non-empty Email attribute makes the finished package be mailed to that
                        ' address at the end.
                        sAyuda = xdomLote.SelectSingleNode("*/@Email").InnerText.Trim
                    End If

                    ' This flag is passed to imprimir and cleared after the first node, so only
                    ' the first certificate of the batch is printed with True.
                    Dim bImprimir As Boolean = True
                    Dim sNLiqui As String = ""
                    ' Comma-separated list of the LocalStorage folders used by this batch. It is
                    ' kept so their files can be copied out and the folders deleted after zipping.
                    Dim sCarpetas As String = ""
                    Dim FolderStorage As String = ""
                    Dim sAyuda2 As String


                    ' This 14-digit timestamp names the batch folder, the Merge folder and the
                    ' output file. The "HH" format is a 24-hour clock, and two calls in the same
                    ' second get the same name.
                    sNLiqui = Date.Now.ToString("yyyyMMddHHmmss")

                    ' sCarpeta, nPrest, codRep and xDocProducto are reset on each pass, so one
                    ' certificate's folder or product data does not carry into the next.
                    For Each nodo As Xml.XmlNode In xdomLote.SelectNodes("CERTIFICACIONES/CERTIFICACION")

                        ' The folder is the batch timestamp plus the KAsociada value when there is
                        ' one. For example, timestamp T and KAsociada 12 give "T/12/".
                        sCarpeta = sNLiqui & "/"
                        nPrest = ""
                        codRep = ""
                        xDocProducto = New Xml.XmlDocument
                        Dim nfile As String = ""
                        Dim nombreDoc As String = ""

                        If Not nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/KAsociada") Is Nothing Then
                            sCarpeta = sCarpeta & nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/KAsociada").InnerText & "/"
                        End If

                        If Not nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Producto") Is Nothing Then
                            nPrest = nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Producto").InnerText
                        End If

                        ' The product name is spliced into the XPath literal, so a name containing
                        ' a single quote makes the query invalid and SelectSingleNode throws.
                        ' Without a matching row, codRep stays empty and getXSLPath receives only
                        ' the default code.
                        If Not xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']") Is Nothing Then
                            xDocProducto.LoadXml(xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']").Attributes("Documentos").Value)

                            ' The Tipo of the product's exported Certificacion document becomes
                            ' the report code handed to getXSLPath.
                            If Not xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Certificacion' and @FORMA='EXPORTAR']") Is Nothing Then
                                codRep = xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Certificacion' and @FORMA='EXPORTAR']").Attributes("Tipo").Value
                            End If
                        End If

                        ' The debtor's document number names the output file. Without it, the name
                        ' falls back to "Default" below.
                        If Not nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/DEUDOR/NDoc") Is Nothing Then

                            nfile = nfile & nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/DEUDOR/NDoc").InnerText

                        End If




                        ' Any exception from creating the folder or updating the folder list is
                        ' caught and ignored, and the node is still printed.
                        Try

                            If sCarpeta.Trim = "" Then
                                sCarpeta = "Default"
                            End If
                            ' These defaults keep folder and file names non-empty. Several
                            ' certificates without NDoc in one folder all get the name "Default".
                            If nfile.Trim = "" Then
                                nfile = "Default"
                            End If

                            If aoStorage.existeDirectorio("LocalStorage/" & sCarpeta, FolderStorage) = False Then
                                aoStorage.CreateDirectory("LocalStorage/" & sCarpeta, FolderStorage)
                            End If

                            ' Splitting the list and checking Contains records each folder once,
                            ' so certificates that share a KAsociada do not add duplicates.
                            If Not sCarpetas.Split(",").Contains("LocalStorage/" & sCarpeta) Then
                                sCarpetas = sCarpetas & "LocalStorage/" & sCarpeta & ","
                            End If
                        Catch ex As Exception

                        End Try

                        ' Separate mode: each certificate is printed into its KAsociada folder
                        ' under the debtor's number. The trailing argument is nArchivo followed by
                        ' today's yyyyMMdd date.
                        If bEsConcatenado = False Then

                            If lote = "1" Then
                                sAyuda2 = getXSLPath(codRep, "00011", xDocProducto)
                            End If

                            If lote = "3" Then
                                sAyuda2 = getXSLPath(codRep, "00013", xDocProducto)
                            End If


                            If lote = "4" Then
                                sAyuda2 = getXSLPath(codRep, "00014", xDocProducto)
                            End If

                            imprimir(rutaImp, "", True, bImprimir, nfile, sCarpeta, sAyuda2, nodo.OuterXml, nfile, nArchivo & Date.Now.ToString("yyyyMMdd"), "")
                        Else

                            ' Merge mode: all certificates go into one folder named Merge plus the
                            ' timestamp. The folder is created on the first node and reused after
                            ' that.
                            Try

                                If aoStorage.existeDirectorio("LocalStorage/Merge" & sNLiqui, FolderStorage) = False Then
                                    aoStorage.CreateDirectory("LocalStorage/Merge" & sNLiqui, FolderStorage)
                                End If
                            Catch ex As Exception

                            End Try

                            If lote = "1" Then
                                rutaXSL = getXSLPath(codRep, "00011", xDocProducto)
                            End If

                            If lote = "3" Then
                                rutaXSL = getXSLPath(codRep, "00013", xDocProducto)
                            End If

                            If lote = "4" Then
                                rutaXSL = getXSLPath(codRep, "00014", xDocProducto)
                            End If

                            ' File names are the timestamp followed by nArchivo, which rises after
                            ' each node, giving distinct names such as T1, T2, T3.
                            imprimir(rutaImp, "", True, bImprimir, sNLiqui & nArchivo, "Merge" & sNLiqui, rutaXSL, nodo.OuterXml, "Liquidacion lote ", Date.Now.ToString("yyyyMMdd"), "")

                            nArchivo = nArchivo + 1
                        End If
                        bImprimir = False

                    Next
                    ' Merge step: every PDF in the Merge folder is appended in the order
                    ' Directory.GetFiles returns them, and that order is not guaranteed to match
                    ' print order.
                    If bEsConcatenado = True Then

                        Dim oMerge As PDFMerge = New PDFMerge()
                        oMerge.LicenseKey = "YOUR_PDFMERGE_LICENSE_KEY"

                        For Each strFile As String In System.IO.Directory.GetFiles(aoStorage.PathBase + "/LocalStorage/Merge" & sNLiqui)

                            ' Only files whose extension is exactly ".pdf" in lowercase are
                            ' merged; any other file in the folder is skipped.
                            If System.IO.Path.GetExtension(strFile) = ".pdf" Then
                                oMerge.AppendPDFFile(strFile)

                                ' Each appended file adds one step. The percentage is written back
                                ' only when it rises, so updateProceso runs at most once per file.
                                ' totalC must be nonzero here because the Decimal division throws
                                ' on zero.
                                If Not oProceso Is Nothing Then
                                    avance = avance + 1
                                    Dim t As Decimal = avance * 100 / totalC

                                    If t > oProceso.Avance Then

                                        oProceso.Avance = t
                                        Me.updateProceso(oProceso)

                                    End If
                                End If
                            End If

                        Next


                        ' The "@" in pathFTP is replaced by IdKatios to reach this installation's
                        ' folder. A Lotes subfolder is created there before anything is copied
                        ' into it.
                        If pathFTP.Trim <> "" Then
                            If System.IO.Directory.Exists(pathFTP.Replace("@", IdKatios) & "\Lotes/") = False Then
                                System.IO.Directory.CreateDirectory(pathFTP.Replace("@", IdKatios) & "\Lotes/")

                            End If


                        End If


                        ' The merged file is saved locally first and then copied to the FTP Lotes
                        ' folder. If the copy fails, including when the target already exists, the
                        ' failure is ignored.
                        oMerge.SaveMergedPDFToFile(aoStorage.PathBase + "/LocalStorage\Certificaciones" & sNLiqui & ".pdf")
                        If pathFTP.Trim <> "" Then
                            Try

                                System.IO.File.Copy(aoStorage.PathBase + "/LocalStorage\Certificaciones" & sNLiqui & ".pdf", pathFTP.Replace("@", IdKatios) & "\Lotes/Certificaciones" & sNLiqui & ".pdf")


                            Catch ex As Exception

                            End Try
                        End If

                        ' The mail is sent only when the batch XML carried an Email attribute.
                        If Not sAyuda Is Nothing Then
                            EnviarMail(sAyuda, "Generación de Archivos", aoStorage.PathBase & "/LocalStorage/".Replace(aoStorage.PathBase, "") & "\Certificaciones" & sNLiqui & ".pdf", True)
                        End If

                        ' In merge mode the return value is the local merged file, whether or not
                        ' the FTP copy succeeded.
                        rutaComprimido = aoStorage.PathBase + "/LocalStorage\Certificaciones" & sNLiqui & ".pdf"

                    Else
                        ' Separate mode: each recorded folder that contains files is copied out
                        ' file by file, and each file counts one step of progress.
                        For Each sep As String In sCarpetas.Split(",")
                            If sep <> "" And System.IO.Directory.GetFiles(aoStorage.PathBase + "/" & sep).Count > 0 Then
                                Dim PahtPDFsC As String = ""
                                If pathFTP.Trim <> "" Then
                                    If System.IO.Directory.Exists(pathFTP.Replace("@", IdKatios) & "\Lotes/") = False Then
                                        System.IO.Directory.CreateDirectory(pathFTP.Replace("@", IdKatios) & "\Lotes/")
                                    End If

                                    ' The FTP destination mirrors the folder below LocalStorage,
                                    ' with the batch timestamp replaced by today's yyyyMMdd date,
                                    ' so batches from the same day share one destination folder.
                                    PahtPDFsC = pathFTP.Replace("@", IdKatios) & "\Lotes/\" & sep.Replace("LocalStorage/", "").Replace("\", "/")
                                    PahtPDFsC = PahtPDFsC.Replace(sNLiqui, Date.Now.ToString("yyyyMMdd"))
                                    Dim PathT As String
                                    For j = 0 To PahtPDFsC.Split("/").Count - 2
                                        PathT = PathT & PahtPDFsC.Split("/")(j)
                                    Next
                                    If System.IO.Directory.Exists(PahtPDFsC) = False Then
                                        System.IO.Directory.CreateDirectory(PahtPDFsC)
                                    End If
                                End If

                                For Each Stfile As String In System.IO.Directory.GetFiles(aoStorage.PathBase + "/" & sep)
                                    If PahtPDFsC.Trim <> "" Then
                                        Try

                                            ' Files are copied under their base name with a ".pdf"
                                            ' extension. File.Copy does not overwrite, so an
                                            ' existing target throws, and that error is skipped
                                            ' like any other copy failure.
                                            System.IO.File.Copy(Stfile, PahtPDFsC & "/" & System.IO.Path.GetFileNameWithoutExtension(Stfile) & ".pdf")
                                        Catch ex As Exception

                                        End Try
                                    End If

                                    If Not oProceso Is Nothing Then
                                        avance = avance + 1
                                        Dim t As Decimal = avance * 100 / totalC

                                        If t > oProceso.Avance Then

                                            oProceso.Avance = t
                                            Me.updateProceso(oProceso)

                                        End If
                                    End If
                                Next

                            End If

                        Next

                        ' The batch folder is created if it is missing, so crearZip always has a
                        ' source even when no certificate produced a file.
                        If aoStorage.existeDirectorio("LocalStorage/" & sNLiqui & "/", FolderStorage) = False Then
                            aoStorage.CreateDirectory("LocalStorage/" & sNLiqui & "/", FolderStorage)

                        End If
                        ' The zip is built before the folders are deleted below; reversing these
                        ' steps would zip empty or missing folders.
                        aoStorage.crearZip("LocalStorage/" & sNLiqui, "LocalStorage/" & sNLiqui & ".zip", FolderStorage)
                        If Not sAyuda Is Nothing Then
                            EnviarMail(sAyuda, "Generación de Archivos", "LocalStorage/" & sNLiqui & ".zip", False)
                        End If

                        ' Every folder in sCarpetas is removed recursively after zipping, so the
                        ' zip is the lasting output. Delete errors are ignored.
                        For Each Sfile As String In sCarpetas.Split(",")
                            If Sfile <> "" Then
                                Try
                                    System.IO.Directory.Delete(aoStorage.PathBase & "/" & Sfile, True)
                                Catch ex2 As Exception

                                End Try

                            End If

                        Next

                        ' In separate mode the return value is the zip in LocalStorage, which
                        ' outlives the deleted folders.
                        rutaComprimido = aoStorage.PathBase + "/LocalStorage/" & sNLiqui & ".zip"

                    End If

                ElseIf lote = "2" Then
                    ' Amortized batches use the 00025 template and folder code, and other extracts
                    ' use 00012. Both share the "Extractos lote " file label.
                    If amortizado = True Then
                        rutaImp = "../site/ImpDPRE.aspx?rep=EXTC&xsl=00025"
                        sCarpeta = "00025"
                        sNombreArchivoLiquidacion = "Extractos lote "
                    Else
                        rutaImp = "../site/ImpDPRE.aspx?rep=EXTC&xsl=00012"
                        sCarpeta = "00012"
                        sNombreArchivoLiquidacion = "Extractos lote "
                    End If
                    ' A non-empty codXSL replaces the template. The report is then addressed by
                    ' IdRep, the folder code becomes codXSL, files are labelled "Archivo ", and
                    ' codRep starts from gsIdKatios.
                    If codXSL <> "" Then
                        rutaImp = "../site/ImpDPRE.aspx?IdRep=" & codXSL
                        sCarpeta = codXSL
                        sNombreArchivoLiquidacion = "Archivo "
                        codRep = gsIdKatios
                    End If

                    Dim bEsConcatenado As Boolean = False

                    Dim nArchivo As Integer = 1
                    Dim xdomLote As New Xml.XmlDocument
                    xdomLote.LoadXml(sDoc)

                    'Buscamos un archivo concatenado
                    If Not xdomLote.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']") Is Nothing AndAlso xdomLote.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']").InnerText.Trim <> "" AndAlso xdomLote.SelectSingleNode("XMLVALORES/PARAMETROS/ATR[@ID='Concatenado']").InnerText.Trim.ToUpper = "TRUE" Then
                        bEsConcatenado = True
                    End If

                    'Buscamos email
                    If Not xdomLote.SelectSingleNode("*/@Email") Is Nothing AndAlso xdomLote.SelectSingleNode("*/@Email").InnerText.Trim <> "" Then
                        sAyuda = xdomLote.SelectSingleNode("*/@Email").InnerText.Trim
                    End If

                    Dim bImprimir As Boolean = True
                    Dim sNLiqui As String = ""
                    Dim sNombre As String
                    Dim FolderStorage As String


                    sNLiqui = Date.Now.ToString("yyyyMMddHHmmss")

                    ' All extracts of the batch share this single timestamp folder, which crearZip
                    ' packs later.
                    If aoStorage.existeDirectorio("LocalStorage/" & sNLiqui, FolderStorage) = False Then
                        aoStorage.CreateDirectory("LocalStorage/" & sNLiqui, FolderStorage)

                    End If

                    ' Name of the merged output. In merge mode it is also the prefix of each
                    ' extract file.
                    Dim sNombreArchivo As String = "Extractos lote " & sNLiqui

                    nArchivo = 1
                    For Each nodo As Xml.XmlNode In xdomLote.SelectNodes("EXTRACTOS/EXTRACTO")
                        If bEsConcatenado = False Then

                            ' nArchivo is increased before use, so in separate mode the first
                            ' extract is numbered 2, for example "Extractos lote 2" followed by
                            ' the timestamp.
                            nArchivo = nArchivo + 1
                            sNombre = "Extractos lote " & nArchivo & sNLiqui

                            ' Amortized extracts drop the number and timestamp and are named only
                            ' "Amortizacion Lote " plus the Ctivo suffix.
                            If amortizado = True Then
                                sNombre = "Amortizacion Lote "
                            End If

                            nPrest = ""
                            If codXSL <> "" Then
                                codRep = gsIdKatios
                            End If


                            xDocProducto = New Xml.XmlDocument
                            If Not nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Producto") Is Nothing Then
                                nPrest = nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Producto").InnerText
                            End If
                            ' The Ctivo value is appended as "- value" to tell files apart. The
                            ' imprimir calls also read it without a null check, so each EXTRACTO
                            ' must carry PRESTAMO/ENCABEZADO/Ctivo.
                            If Not nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo") Is Nothing Then
                                sNombre = sNombre & "- " & nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText
                            End If

                            ' Amortized extracts take the report code from the product's
                            ' "Amortizacion" export document, and others from "Extracto". With no
                            ' match, codRep keeps whatever value it already held.
                            If amortizado = True Then

                                If Not xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']") Is Nothing Then
                                    xDocProducto.LoadXml(xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']").Attributes("Documentos").Value)

                                    If Not xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Amortizacion' and @FORMA='EXPORTAR']") Is Nothing Then
                                        codRep = xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Amortizacion' and @FORMA='EXPORTAR']").Attributes("Tipo").Value
                                    End If
                                End If


                                ' imprimir returns the path of the generated file, which is mailed
                                ' immediately through enviarMailConPDF with bEnviarMailCliente
                                ' passed through unchanged.
                                sRutaArchivo = imprimir(rutaImp, "", True, bImprimir, sNombre, sNLiqui, getXSLPath(codRep, sCarpeta, xDocProducto), nodo.OuterXml, sNombreArchivoLiquidacion, nArchivo & sNLiqui, nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText)

                                oEnvioCorreos.enviarMailConPDF(sRutaArchivo, "Correo " & sNombreArchivoLiquidacion, "notificaciones@correo.example", sNombreArchivoLiquidacion, Me, bEnviarMailCliente)
                            Else
                                If Not xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']") Is Nothing Then
                                    xDocProducto.LoadXml(xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']").Attributes("Documentos").Value)

                                    If Not xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Extracto' and @FORMA='EXPORTAR']") Is Nothing Then
                                        codRep = xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Extracto' and @FORMA='EXPORTAR']").Attributes("Tipo").Value
                                    End If
                                End If

                                sRutaArchivo = imprimir(rutaImp, "", True, bImprimir, sNombre, sNLiqui, getXSLPath(codRep, sCarpeta, xDocProducto), nodo.OuterXml, sNombreArchivoLiquidacion, nArchivo & sNLiqui, nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText)

                                oEnvioCorreos.enviarMailConPDF(sRutaArchivo, "Correo " & sNombreArchivoLiquidacion, "notificaciones@correo.example", sNombreArchivoLiquidacion, Me, bEnviarMailCliente)
                            End If

                        Else
                            ' Merge mode: extracts are numbered from 1 after the shared prefix,
                            ' for example "Extractos lote T1" then "Extractos lote T2", and all
                            ' are written to the timestamp folder for merging.
                            nPrest = ""
                            xDocProducto = New Xml.XmlDocument
                            If Not nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Producto") Is Nothing Then
                                nPrest = nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Producto").InnerText
                            End If
                            If amortizado = True Then

                                If Not xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']") Is Nothing Then
                                    xDocProducto.LoadXml(xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']").Attributes("Documentos").Value)

                                    If Not xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Amortizacion' and @FORMA='EXPORTAR']") Is Nothing Then
                                        codRep = xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Amortizacion' and @FORMA='EXPORTAR']").Attributes("Tipo").Value
                                    End If
                                End If

                                ' The trailing argument here is the bare timestamp, unlike
                                ' separate mode, which puts nArchivo before it.
                                sRutaArchivo = imprimir(rutaImp, "", True, bImprimir, sNombreArchivo & nArchivo, sNLiqui, getXSLPath(codRep, sCarpeta, xDocProducto), nodo.OuterXml, sNombreArchivoLiquidacion, sNLiqui, nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText)

                                oEnvioCorreos.enviarMailConPDF(sRutaArchivo, "Correo " & sNombreArchivoLiquidacion, "notificaciones@correo.example", sNombreArchivoLiquidacion, Me, bEnviarMailCliente)
                            Else
                                If Not xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']") Is Nothing Then
                                    xDocProducto.LoadXml(xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']").Attributes("Documentos").Value)

                                    If Not xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Extracto' and @FORMA='EXPORTAR']") Is Nothing Then
                                        codRep = xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Extracto' and @FORMA='EXPORTAR']").Attributes("Tipo").Value
                                    End If
                                End If

                                sRutaArchivo = imprimir(rutaImp, "", True, bImprimir, sNombreArchivo & nArchivo, sNLiqui, getXSLPath(codRep, sCarpeta, xDocProducto), nodo.OuterXml, sNombreArchivoLiquidacion, sNLiqui, nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText)

                                oEnvioCorreos.enviarMailConPDF(sRutaArchivo, "Correo " & sNombreArchivoLiquidacion, "notificaciones@correo.example", sNombreArchivoLiquidacion, Me, bEnviarMailCliente)
                            End If

                            nArchivo = nArchivo + 1

                        End If
                    Next
                    ' Merging reads every ".pdf" file from the timestamp folder and applies the
                    ' same progress rule as the certificate branch.
                    If bEsConcatenado = True Then

                        Dim oMerge As PDFMerge = New PDFMerge()
                        oMerge.LicenseKey = "YOUR_PDFMERGE_LICENSE_KEY"

                        For Each strFile As String In System.IO.Directory.GetFiles(aoStorage.PathBase & "/LocalStorage//" & sNLiqui)
                            If System.IO.Path.GetExtension(strFile) = ".pdf" Then
                                oMerge.AppendPDFFile(strFile)

                                If Not oProceso Is Nothing Then
                                    avance = avance + 1
                                    Dim t As Decimal = avance * 100 / totalC

                                    If t > oProceso.Avance Then

                                        oProceso.Avance = t
                                        Me.updateProceso(oProceso)

                                    End If
                                End If

                            End If
                        Next


                        ' Without pathFTP, the merged PDF is not written anywhere and the method
                        ' returns an empty string.
                        If pathFTP.Trim <> "" Then

                            If System.IO.Directory.Exists(pathFTP.Replace("@", IdKatios) & "/Lotes/") = False Then

                                System.IO.Directory.CreateDirectory(pathFTP.Replace("@", IdKatios) & "/Lotes/")

                            End If
                            ' The merged file is saved in the FTP Lotes folder first, then copied
                            ' back into the local timestamp folder so the mail can attach a local
                            ' file. The returned path points at the FTP copy.
                            oMerge.SaveMergedPDFToFile(pathFTP.Replace("@", IdKatios) & "/Lotes/\" & sNombreArchivo & ".pdf")
                            Try

                                System.IO.File.Copy(pathFTP.Replace("@", IdKatios) & "/Lotes/\" & sNombreArchivo & ".pdf", aoStorage.PathBase & "/LocalStorage/" & sNLiqui & "/" & sNombreArchivo & ".pdf")
                            Catch ex As Exception

                            End Try


                            If Not sAyuda Is Nothing Then
                                EnviarMail(sAyuda, "Generación de Archivos", aoStorage.PathBase & "/LocalStorage/" & sNLiqui & "/" & sNombreArchivo & ".pdf", True)
                            End If
                            rutaComprimido = pathFTP.Replace("@", IdKatios) & "/Lotes/\" & sNombreArchivo & ".pdf"
                        Else
                            rutaComprimido = ""
                        End If
                    Else
                        ' Separate mode: the timestamp folder holding all extracts is zipped, and
                        ' the zip path is returned.
                        aoStorage.crearZip("LocalStorage/" & sNLiqui, "LocalStorage/" & sNLiqui & ".zip", FolderStorage)
                        Try

                            ' Any failure of this copy, such as an absent source file, is caught
                            ' and ignored before the mail is sent.
                            System.IO.File.Copy(pathFTP.Replace("@", IdKatios) & "/Lotes/\" & sNombreArchivo & ".pdf", aoStorage.PathBase & "/LocalStorage/" & sNLiqui & "/" & sNombreArchivo & ".pdf")
                        Catch ex As Exception

                        End Try

                        ' The zip, not the individual PDFs, is mailed to the Email address.
                        If Not sAyuda Is Nothing Then
                            EnviarMail(sAyuda, "Generación de Archivos", aoStorage.PathBase + "/LocalStorage/" & sNLiqui & ".zip", True)
                        End If
                        rutaComprimido = aoStorage.PathBase + "/LocalStorage/" & sNLiqui & ".zip"
                    End If
                ElseIf lote = "2" Then
                    If amortizado = True Then
                        rutaImp = "../site/ImpDPRE.aspx?rep=EXTC&xsl=00025"
                    Else
                        rutaImp = "../site/ImpDPRE.aspx?rep=EXTC&xsl=00012"
                    End If

                    Dim bLoteConcatenado As Boolean = False
                    Dim nArchivo As Integer = 1

                    Dim xdomLote As New Xml.XmlDocument

                    xdomLote.LoadXml(sDoc)

                    ' In this branch, Concatenado and Email are read directly as attributes of the
                    ' EXTRACTOS root element, and Concatenado must equal "1" exactly.
                    If Not xdomLote.SelectSingleNode("EXTRACTOS").Attributes("Concatenado") Is Nothing Then
                        If xdomLote.SelectSingleNode("EXTRACTOS").Attributes("Concatenado").Value = "1" Then
                            bLoteConcatenado = True
                        End If
                    End If

                    If Not xdomLote.SelectSingleNode("EXTRACTOS").Attributes("Email") Is Nothing Then
                        sAyuda = xdomLote.SelectSingleNode("EXTRACTOS").Attributes("Email").Value
                    End If


                    Dim bImprimir As Boolean = True
                    Dim sNLiqui As String = ""
                    Dim sNombre As String
                    Dim FolderStorage As String

                    sNLiqui = Date.Now.ToString("yyyyMMddhhmmss")
                    If Not aoStorage.existeDirectorio("LocalStorage/" & Date.Now.ToString("yyyyMMddhhmmss"), FolderStorage) Then
                        aoStorage.CreateDirectory("LocalStorage/" & Date.Now.ToString("yyyyMMddhhmmss"), FolderStorage)
                    End If
                    ' The file prefix carries only the day, so extract names differ only by the
                    ' number appended to it.
                    sNombre = "Extractos lote " & Date.Now.ToString("yyyyMMdd")

                    nArchivo = 1
                    For Each nodo As Xml.XmlNode In xdomLote.SelectNodes("EXTRACTOS/EXTRACTO")

                        If bLoteConcatenado = False Then
                            nArchivo = nArchivo + 1

                            nPrest = ""
                            codRep = ""
                            xDocProducto = New Xml.XmlDocument

                            ' The report code comes from "Amortizacion" for amortized batches and
                            ' "Extracto" otherwise, paired with the 00025 or 00012 default in
                            ' getXSLPath.
                            If amortizado = True Then


                                If Not xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']") Is Nothing Then
                                    xDocProducto.LoadXml(xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']").Attributes("Documentos").Value)

                                    If Not xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Amortizacion' and @FORMA='EXPORTAR']") Is Nothing Then
                                        codRep = xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Amortizacion' and @FORMA='EXPORTAR']").Attributes("Tipo").Value
                                    End If
                                End If

                                imprimir(rutaImp, "", True, bImprimir, sNombre & nArchivo, sNLiqui, getXSLPath(codRep, "00025", xDocProducto), nodo.OuterXml, "Extractos lote ", sNLiqui, nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText)
                            Else
                                If Not xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']") Is Nothing Then
                                    xDocProducto.LoadXml(xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']").Attributes("Documentos").Value)

                                    If Not xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Extracto' and @FORMA='EXPORTAR']") Is Nothing Then
                                        codRep = xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Extracto' and @FORMA='EXPORTAR']").Attributes("Tipo").Value
                                    End If
                                End If

                                imprimir(rutaImp, "", True, bImprimir, sNombre & nArchivo, sNLiqui, getXSLPath(codRep, "00012", xDocProducto), nodo.OuterXml, "Extractos lote ", sNLiqui, nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText)
                            End If

                        Else
                            nPrest = ""
                            codRep = ""
                            xDocProducto = New Xml.XmlDocument

                            If Not nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Producto") Is Nothing Then
                                nPrest = nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Producto").InnerText
                            End If

                            If Not xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']") Is Nothing Then
                                xDocProducto.LoadXml(xPPdoc.DocumentElement.SelectSingleNode("row[@Nombre='" & nPrest & "']").Attributes("Documentos").Value)

                                ' The merge path here looks up the product document named
                                ' "Extractos" to obtain its report code.
                                If Not xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Extractos' and @FORMA='EXPORTAR']") Is Nothing Then
                                    codRep = xDocProducto.SelectSingleNode("RESPUESTA/DOC[@Nombre='Extractos' and @FORMA='EXPORTAR']").Attributes("Tipo").Value
                                End If
                            End If

                            imprimir(rutaImp, "", True, bImprimir, sNombre & nArchivo, sNLiqui, getXSLPath(codRep, "00012", xDocProducto), nodo.OuterXml, "Extractos lote ", nArchivo & Date.Now.ToString("yyyyMMdd"), nodo.SelectSingleNode("PRESTAMO/ENCABEZADO/Ctivo").InnerText)

                            nArchivo = nArchivo + 1

                        End If

                    Next
                    If bLoteConcatenado = True Then

                        Dim oMerge As PDFMerge = New PDFMerge()
                        oMerge.LicenseKey = "YOUR_PDFMERGE_LICENSE_KEY"

                        For Each strFile As String In System.IO.Directory.GetFiles(oProceso.IdKatios & "/" & sNLiqui)

                            If System.IO.Path.GetExtension(strFile) = ".pdf" Then
                                oMerge.AppendPDFFile(strFile)

                                If Not oProceso Is Nothing Then
                                    avance = avance + 1
                                    Dim t As Decimal = avance * 100 / totalC

                                    If t > oProceso.Avance Then

                                        oProceso.Avance = t
                                        Me.updateProceso(oProceso)

                                    End If
                                End If

                            End If

                        Next


                        If pathFTP.Trim <> "" Then

                            If System.IO.Directory.Exists(pathFTP.Replace("@", IdKatios) & "/Lotes/") = False Then

                                System.IO.Directory.CreateDirectory(pathFTP.Replace("@", IdKatios) & "/Lotes/")

                            End If
                            ' The merged output is saved to the FTP Lotes folder under the
                            ' day-based name and mailed from that location.
                            oMerge.SaveMergedPDFToFile(pathFTP.Replace("@", IdKatios) & "/Lotes/" & sNombre & ".pdf")
                            Try

                                System.IO.File.Copy(pathFTP.Replace("@", IdKatios) & "/Lotes/\" & sNombre & ".pdf", aoStorage.PathBase & "/LocalStorage/" & sNLiqui & "/" & sNombre & ".pdf")
                            Catch ex As Exception

                            End Try

                            If Not sAyuda Is Nothing Then
                                EnviarMail(sAyuda, "Generación de Archivos", pathFTP.Replace("@", IdKatios) & "/Lotes/\" & sNombre & ".pdf", True)
                            End If
                            rutaComprimido = pathFTP.Replace("@", IdKatios) & "\" & sNombre & ".pdf"
                        Else
                            rutaComprimido = ""
                        End If
                    Else
                        ' Separate mode zips the timestamp folder and returns the zip path.
                        aoStorage.crearZip("LocalStorage/" & sNLiqui, "LocalStorage/" & sNLiqui & ".zip", FolderStorage)


                        If pathFTP.Trim <> "" Then
                            Try

                                System.IO.File.Copy(pathFTP.Replace("@", IdKatios) & "/Lotes/" & "\" & sNombre & ".pdf", aoStorage.PathBase & "/LocalStorage/" & sNLiqui & "/" & sNombre & ".pdf")
                            Catch ex As Exception

                            End Try
                        End If

                        rutaComprimido = aoStorage.PathBase & "/LocalStorage/" & sNLiqui & ".zip"
                    End If
                End If
            Else
                ' Any lote other than 1 to 5 is rejected with an exception instead of returning a
                ' path.
                Throw New Exception("No hay datos de lote")
            End If
        Else
            errorArchivos = "No se pudo recuperar la información"
        End If

        ' Holds the merged PDF path, the zip path, an empty string, or Nothing when sDoc was
        ' empty.
        Return rutaComprimido
    End Function

#End Region

End Class
