' Builds printable and mailable output for loan documents. One routine copies an advance-interest
' value from a certifications XML file onto a loan XML document. Another resolves a relative XSL
' path from a response document's DOC entries. imprimir turns an XML string into HTML through that
' kind of XSL, then writes the HTML as an A4 PDF under LocalStorage and returns the PDF path.
' EnviarMail sends a stored file with a body read from a note. All file locations are built from
' aoStorage.PathBase.
Imports PrisaDex
Imports ElraZo
Imports Trace

Partial Public Class FRNKatios


    ''' <summary>
    ''' Finds the CxCIntAnticipados entry whose Libranza equals sCtivo and writes its Valor as an
    ''' InteresesAnticipados attribute on PRESTAMO/SALDOSCORTE. A missing file or entry still adds
    ''' the attribute, with value 0. Any exception is only traced, so the caller cannot tell that
    ''' xPrestamo may be left without the attribute.
    ''' </summary>
    Public Sub agregarNodoInteresesAnticipados(ByRef xPrestamo As Xml.XmlDocument, ByVal sCtivo As Integer)
        we7Trace.GetInstance.escribir(0, "agregarNodoInteresesAnticipados", "Entro")
        Try
            Dim sValorInteresesAnticipados As Double
            Dim xDocAnticipados As Xml.XmlDocument
            Dim oAttrib As Xml.XmlAttribute
            xDocAnticipados = New Xml.XmlDocument
            sValorInteresesAnticipados = 0
            If System.IO.File.Exists(aoStorage.PathBase + "\Docs\ORG\Certificaciones\CxCInteresesAnticipados.xml") Then
                xDocAnticipados.Load(aoStorage.PathBase + "\Docs\ORG\Certificaciones\CxCInteresesAnticipados.xml")
                If xDocAnticipados.SelectSingleNode("/Libranzas/CxCIntAnticipados[@Libranza='" & sCtivo & "']") IsNot Nothing Then
                    ' The attribute text is converted implicitly to Double. A non-numeric Valor
                    ' throws here and lands in the Catch before anything is appended.
                    sValorInteresesAnticipados = xDocAnticipados.SelectSingleNode("/Libranzas/CxCIntAnticipados[@Libranza='" & sCtivo & "']/@Valor").InnerText

                End If

            End If

            we7Trace.GetInstance.escribir(0, "agregarNodoInteresesAnticipados", "Valor Intereses Anticipados: " & sValorInteresesAnticipados)
            oAttrib = xPrestamo.CreateAttribute("InteresesAnticipados")
            oAttrib.Value = sValorInteresesAnticipados
            xPrestamo.SelectSingleNode("PRESTAMO/SALDOSCORTE").Attributes.Append(oAttrib)
            we7Trace.GetInstance.escribir(0, "agregarNodoInteresesAnticipados", "Append de Nodo en saldos Corte")
            we7Trace.GetInstance.escribir(0, "agregarNodoInteresesAnticipados", "Salio Exitosamente")
        Catch ex As Exception
            we7Trace.GetInstance.escribir(0, "agregarNodoInteresesAnticipados", "Salio Error:" + ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' A DOC entry whose Plantilla matches sXsl supplies the folder from its Tipo. Otherwise sRep
    ''' is used, or REP when sRep is blank. For example, sXsl "Extracto" with no match and sRep ""
    ''' gives Docs\REP\Extracto.xsl, and a match with Tipo "CERT" gives Docs\CERT\Extracto.xsl.
    ''' </summary>
    Private Function getXSLPath(ByVal sRep As String, ByVal sXsl As String, ByVal xDocumentos As Xml.XmlDocument) As String
        Dim sPlantilla As String
        Dim sReporte As String
        sPlantilla = sXsl
        sReporte = ""
        If xDocumentos.SelectSingleNode("/RESPUESTA/DOC[@Plantilla='" + sXsl + "']") Is Nothing Then
            If sRep.Trim() = "" Then
                sReporte = "REP"
            Else
                sReporte = sRep
            End If
        Else
            sReporte = xDocumentos.SelectSingleNode("/RESPUESTA/DOC[@Plantilla='" + sXsl + "']/@Tipo").InnerText
        End If

        we7Trace.GetInstance.escribir(1, "getXSLPath", "PATH: Docs\" + sReporte + "\" + sPlantilla + ".xsl")
        Return "Docs\" + sReporte + "\" + sPlantilla + ".xsl"

    End Function
    ''' <summary>
    ''' The body comes from Notas\GeneracionArchivos.txt when storage has it; otherwise Texto is
    ''' left Nothing. When isPathOriginal is False, sArchivo is taken as relative to PathBase.
    ''' </summary>
    Public Sub EnviarMail(ByVal destinatario As String, ByVal sAsunto As String, ByVal sArchivo As String, Optional ByVal isPathOriginal As Boolean = False)

        Dim oFuncionario As SM1968
        Dim sSrcDocs As String
        Dim sBodyMail
        oFuncionario = New SM1968()
        sSrcDocs = "Notas\GeneracionArchivos.txt"
        Dim origen As String
        ' origen, as set by existe, is handed on to getString.
        If aoStorage.existe(sSrcDocs, origen) Then
            sBodyMail = aoStorage.getString(sSrcDocs, origen)
        End If

        If isPathOriginal Then
            oFuncionario.PathArchivo = sArchivo
        Else
            oFuncionario.PathArchivo = aoStorage.PathBase + "/" + sArchivo
        End If

        oFuncionario.Texto = sBodyMail

        oFuncionario.Para = destinatario
        oFuncionario.Asunto = sAsunto
        oFuncionario.Send(False, "", "", False)

    End Sub
    ''' <summary>
    ''' Returns the full PDF path, or an empty string when sArchivo is empty.
    ''' </summary>
    Private Function imprimir(ByVal cadurl As String, ByVal reporte As String, ByVal isMasivo As Boolean, ByVal isFirst As Boolean, Optional ByVal sArchivo As String = "", Optional ByVal sCArchivo As String = "", Optional ByVal sPathXSL As String = "", Optional ByVal sDoc As String = "", Optional ByVal buffer1 As String = "", Optional ByVal buffer2 As String = "", Optional ByVal sExtracto As String = "") As String

        Dim pdf As Winnovative.PdfConverter
        Dim PathHTML As String = ""
        Dim xTransformador As System.Xml.Xsl.XslTransform
        Dim sFileName As String
        Dim sReader As System.IO.StreamReader
        Dim sSalidaHTML As String
        Dim PathBase As String

        Dim sArchivoXML As String
        Dim sArchivoReporte As String

        Dim xDoc As Xml.XmlDocument
        If sPathXSL <> "" Then
            xTransformador = New System.Xml.Xsl.XslTransform()
            xTransformador.Load(aoStorage.PathBase + "/" + sPathXSL)
            xDoc = New Xml.XmlDocument
            xDoc.LoadXml(sDoc)
            Dim i As Integer
            i = 0
            PathBase = "LocalStorage/Archivo"

            ' Probes for the first free index. If Archivo0.xml and Archivo1.xml exist, the XML
            ' goes to Archivo2.xml. The HTML probe below restarts at 0, so the two indexes can
            ' differ.
            While aoStorage.existeFisico(PathBase + CStr(i) + ".xml", "")
                i = i + 1
            End While
            sArchivoXML = PathBase + CStr(i) + ".xml"
            i = 0
            While aoStorage.existeFisico(PathBase + CStr(i) + ".html", "")
                i = i + 1
            End While

            ' With i = 0 and sExtracto "X", the output is LocalStorage/Archivo0_X.html. The probe
            ' above checks only the unsuffixed name.
            If sExtracto <> "" Then
                PathHTML = PathBase + CStr(i) + "_" + sExtracto + ".html"
            Else
                PathHTML = PathBase + CStr(i) + ".html"
            End If
            ' Transform reads its input from a file path, so the XML must be saved before the
            ' call.
            xDoc.Save(aoStorage.PathBase + "/" + sArchivoXML)
            xTransformador.Transform(aoStorage.PathBase + "/" + sArchivoXML, aoStorage.PathBase + "/" + PathHTML)
            sReader = New System.IO.StreamReader(aoStorage.PathBase + "/" + PathHTML)
            sSalidaHTML = sReader.ReadToEnd()
            sReader.Close()
            sReader.Dispose()
            sReader = Nothing
            GC.Collect()
        End If

        pdf = New Winnovative.PdfConverter()
        pdf.PdfDocumentOptions.PdfPageSize = Winnovative.PdfPageSize.A4
        pdf.PdfDocumentOptions.PdfCompressionLevel = Winnovative.PdfCompressionLevel.Normal
        pdf.PdfDocumentOptions.ShowHeader = False
        pdf.PdfDocumentOptions.ShowFooter = False
        pdf.PdfDocumentOptions.ShowFooter = False
        pdf.PdfDocumentOptions.AutoSizePdfPage = True
        pdf.PdfDocumentOptions.JpegCompressionEnabled = False
        pdf.PdfDocumentOptions.EmbedFonts = True
        pdf.LicenseKey = "YOUR_LICENSE_KEY"
        ' On the first call of a run, the combined buffer1+buffer2 PDF is removed; delete failures
        ' are ignored.
        If isFirst Then
            Try
                If System.IO.File.Exists(aoStorage.PathBase + "/LocalStorage/\" + buffer1 + buffer2 + ".pdf") Then
                    System.IO.File.Delete(aoStorage.PathBase + "/LocalStorage/\" + buffer1 + buffer2 + ".pdf")
                End If
            Catch ex As Exception

            End Try
        End If

        If sArchivo <> "" Then
            Try
                ' An existing target PDF is deleted so the save writes a fresh file; errors here
                ' are swallowed.
                If System.IO.File.Exists(aoStorage.PathBase + "/LocalStorage/\" + sCArchivo + "\" + sArchivo + ".pdf") Then
                    System.IO.File.Delete(aoStorage.PathBase + "/LocalStorage/\" + sCArchivo + "\" + sArchivo + ".pdf")
                End If
            Catch ex As Exception

            End Try
            ' Only suffixed extract HTML is moved into the sCArchivo folder, keeping its file
            ' name. Unsuffixed HTML stays in LocalStorage.
            If PathHTML.Trim() <> "" AndAlso sExtracto <> "" Then
                Try
                    If System.IO.File.Exists(aoStorage.PathBase + "/" + PathHTML) Then
                        System.IO.File.Move(aoStorage.PathBase + "/" + PathHTML, aoStorage.PathBase + "/LocalStorage/\" + sCArchivo + "\" + System.IO.Path.GetFileName(aoStorage.PathBase + "/" + PathHTML))
                    End If
                Catch ex As Exception

                End Try

            End If
            ' Converts the HTML text already read into memory, so moving the HTML file first does
            ' not affect the PDF.
            pdf.SavePdfFromHtmlStringToFile(sSalidaHTML, aoStorage.PathBase + "/LocalStorage/\" + sCArchivo + "\" + sArchivo + ".pdf", "")
            Return aoStorage.PathBase + "/LocalStorage/\" + sCArchivo + "\" + sArchivo + ".pdf"
        End If
        Return ""
    End Function


End Class
