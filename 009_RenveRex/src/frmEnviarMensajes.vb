' Produces the files for a notification from one XML document. The document is saved to a TEMP
' folder under pathBase. Two XSLT stylesheets then turn it into a full HTML page and an HTML
' message body, and the page is converted to PDF. The PDF and the body are moved into ADJUNTO and
' CMENSAJE folders under PathArchivosXIdDiario, per IdKatios and per idDiario. Progress and errors
' go to we7Trace. An exception in the main sequence deletes the saved XML and returns False.
Imports PrisaDex
Imports Trace

Imports System.Xml.Xsl
Imports System.Xml
Imports System.Configuration
Imports System.IO
Imports System.Net.Mail


Public Class frmEnviarMensajes

    Public Function generarCorreo(ByVal sIdKatios As String, ByVal isXSL_PDF As String, ByVal isXSL_CMensaje As String, ByVal ixDocImprimir As XmlDocument, ByVal idDiario As String, ByVal idSolicitud As String, ByRef sError As String) As Boolean

        Dim sPathHTML As String = ""
        Dim sPathCuerpoHTML As String = ""
        Dim sPathPDF As String = ""
        Dim sPathXsl As String = ""
        Dim sPathXml As String = ""

        Try

            Dim sBuffer As String
            Dim sStreamReader As StreamReader
            Dim oHtmlToPdfConverter As Winnovative.PdfConverter
            Dim oSettings As XsltSettings
            Dim oXsl As XslCompiledTransform
            Dim oXsl2 As XslCompiledTransform

            oHtmlToPdfConverter = New Winnovative.PdfConverter()
            oHtmlToPdfConverter.LicenseKey = "YOUR_WINNOVATIVE_LICENSE_KEY"

            ' pathBase is read from AppSettings each time it is used. If it is missing, ToString
            ' throws, and the outer Catch returns False.
            If Not Directory.Exists(ConfigurationManager.AppSettings("pathBase").ToString & "\TEMP") Then Directory.CreateDirectory(ConfigurationManager.AppSettings("pathBase").ToString & "\TEMP")

            oXsl = New XslCompiledTransform()
            oXsl2 = New XslCompiledTransform()

            sPathHTML = ConfigurationManager.AppSettings("pathBase").ToString & "\TEMP\" & idSolicitud & "_" & Format(Now, "yyyyMMddHHmmss") & ".html"
            sPathCuerpoHTML = ConfigurationManager.AppSettings("pathBase").ToString & "\TEMP\" & "InfoCorreo" & idSolicitud & "_" & Format(Now, "yyyyMMddHHmmss") & ".html"
            sPathPDF = ConfigurationManager.AppSettings("pathBase").ToString & "\TEMP\" & idSolicitud & "_" & Format(Now, "yyyyMMddHHmmss") & ".pdf"
            sPathXsl = ConfigurationManager.AppSettings("pathBase").ToString & "\XSL\"
            ' This name has no timestamp, so two calls with the same idSolicitud write to the same
            ' XML file.
            sPathXml = ConfigurationManager.AppSettings("pathBase").ToString & "\TEMP\" & idSolicitud & "XMLSolicitud.xml"

            ' The arguments are enableDocumentFunction=False and enableScript=True. The XSLT
            ' document() function is off and embedded script blocks are allowed.
            oSettings = New XsltSettings(False, True)
            ixDocImprimir.Save(sPathXml)

            ' A load failure is only logged. The Transform calls below then throw on the unloaded
            ' transform, and the outer Catch returns False.
            Try
                oXsl.Load(sPathXsl & isXSL_PDF, oSettings, New XmlUrlResolver())
                oXsl2.Load(sPathXsl & isXSL_CMensaje, oSettings, New XmlUrlResolver())
            Catch ex As Exception
                we7Trace.GetInstance.escribir(1, "frmEnviarMensajes generarCorreo()", "Error Inesperado XSL: IdDiario: " & idDiario & ", Descripcion: " & ex.Message)
            End Try


            we7Trace.GetInstance.escribir(1, "frmEnviarMensajes generarCorreo()", "Transformacion XSL PDF Inicio, IdDiario:" & idDiario)
            ' The XML is read back from the saved file, and the HTML is written straight to the
            ' TEMP path.
            oXsl.Transform(sPathXml, sPathHTML)
            we7Trace.GetInstance.escribir(1, "frmEnviarMensajes generarCorreo()", "Transformacion XSL PDF Termino, IdDiario:" & idDiario)


            we7Trace.GetInstance.escribir(1, "frmEnviarMensajes generarCorreo()", "Transformacion XSL CMensaje Inicio, IdDiario:" & idDiario)
            oXsl2.Transform(sPathXml, sPathCuerpoHTML)
            we7Trace.GetInstance.escribir(1, "frmEnviarMensajes generarCorreo()", "Transformacion XSL CMensaje Termino, IdDiario:" & idDiario)

            ' The whole HTML page is read into one string, because the converter takes HTML text
            ' rather than a path.
            sStreamReader = New StreamReader(sPathHTML)
            sBuffer = sStreamReader.ReadToEnd()

            oHtmlToPdfConverter.SavePdfFromHtmlStringToFile(sBuffer, sPathPDF)

            Dim pathArchivosXIdDiario As String = ""

            ' When the PathArchivosXIdDiario setting is absent, a fixed local folder is used.
            If ConfigurationManager.AppSettings("PathArchivosXIdDiario") IsNot Nothing Then
                pathArchivosXIdDiario = ConfigurationManager.AppSettings("PathArchivosXIdDiario").ToString
            Else
                pathArchivosXIdDiario = "C:\Desarrollo\BD\Docs"
            End If

            ' Directory.CreateDirectory also creates any missing parent folders, such as the
            ' IdKatios and idDiario levels.
            If Not Directory.Exists(pathArchivosXIdDiario & "\" & sIdKatios & "\" & idDiario & "\ADJUNTO") Then Directory.CreateDirectory(pathArchivosXIdDiario & "\" & sIdKatios & "\" & idDiario & "\ADJUNTO")
            If Not Directory.Exists(pathArchivosXIdDiario & "\" & sIdKatios & "\" & idDiario & "\CMENSAJE") Then Directory.CreateDirectory(pathArchivosXIdDiario & "\" & sIdKatios & "\" & idDiario & "\CMENSAJE")

            ' Move errors are only logged, so the method still returns True. If a move fails, the
            ' XML file is not deleted and stays in TEMP.
            Try
                File.Move(sPathPDF, pathArchivosXIdDiario & "\" & sIdKatios & "\" & idDiario & "\ADJUNTO\" & Path.GetFileName(sPathPDF))
                File.Move(sPathCuerpoHTML, pathArchivosXIdDiario & "\" & sIdKatios & "\" & idDiario & "\CMENSAJE\" & Path.GetFileName(sPathCuerpoHTML))
                File.Delete(sPathXml)
            Catch ex As Exception
                we7Trace.GetInstance.escribir(1, "frmEnviarMensajes generarCorreo()", "Error Al mover archivos para notificacion: IdDiario: " & idDiario & ", Descripcion: " & ex.Message)
            End Try
            Return True
        Catch ex As Exception
            ' Only the saved XML is cleaned up here. Any HTML or PDF already written stays in
            ' TEMP.
            If File.Exists(sPathXml) Then File.Delete(sPathXml)
            we7Trace.GetInstance.escribir(1, "frmEnviarMensajes generarCorreo()", "Error Inesperado: IdDiario: " & idDiario & ", Descripcion: " & ex.Message)
            Return False
        End Try
    End Function

End Class
