Imports PrisaDex
Imports System.Xml.XPath
Imports System.Web
Imports System.Xml
Imports System.IO
Imports System.Web.OutputCacheModule
Imports System.Globalization
Imports wnvhtmltopdf
Imports System.Xml.Serialization
Imports wnvpdfmerge
Imports System.Text
Imports System.Configuration
Imports System.Security.Cryptography.X509Certificates
Imports ElraZo
Imports System.Management
Imports System.Security.Cryptography.Xml
Imports Trace
Imports System.Xml.Xsl
Imports System.Data
Imports WE7EncCLV

<Serializable()>
Public Class FRNGenerales
    ''' <summary>
    ''' Stays empty unless the constructor's lookup by IdKatios reports lnResp = 0. In that case it
    ''' holds the company connection string built by getEmpresaBDat.
    ''' </summary>
    Private gsConexion As String
    Private gsIdKatios As String
    ''' <summary>
    ''' Created by both constructors. ptTransformarXml resolves the stylesheet and the output PDF
    ''' against its PathBase.
    ''' </summary>
    Dim aoStorage As ABSStorage
    ''' <summary>
    ''' Does a two-step lookup. It reads the BaseDatos column for gsIdKatios through the SQLSTR
    ''' connection, then puts the trimmed value in place of %BDAT% in the SQLSTRK template. For
    ''' example, BaseDatos "Emp01 " turns "Database=%BDAT%" into "Database=Emp01". gsIdKatios must
    ''' already be set, which is why the constructor assigns it first.
    ''' </summary>
    Public Function getEmpresaBDat() As String
        Dim lsSQL As String
        Dim lnResp As Int64
        Dim loSQL As GSQL
        Dim lsError As String
        Dim lsBDat As String
        Dim sConexion As String = ConfigurationManager.AppSettings("SQLSTR").ToString
        loSQL = New GSQL(sConexion)
        lsError = ""
        ' Single quotes in the id are doubled, so an id such as a'b stays one SQL string literal.
        lsSQL = "SELECT BaseDatos from Katios with(nolock) where IdKatios='" & Replace(Me.gsIdKatios, "'", "''") & "'"
        lsBDat = loSQL.sql_SeleccionValor(lsSQL, lnResp, lsError)
        Dim sConexionk As String = ConfigurationManager.AppSettings("SQLSTRK").ToString
        sConexionk = sConexionk.Replace("%BDAT%", lsBDat.Trim)
        Return sConexionk
    End Function
    ''' <summary>
    ''' Resolves the company connection first, then queries Katios on that connection for the same
    ''' id.
    ''' </summary>
    Public Sub New(ByVal isIdKatios As String)
        aoStorage = New Storage().getStorage()
        Dim lsError As String
        Dim xResp As XmlDocument
        Dim lnResp As Int64
        Dim loSQL As GSQL
        Dim lsSQL As Object
        xResp = New XmlDocument
        gsIdKatios = isIdKatios
        Dim sConexion As String = getEmpresaBDat()
        loSQL = New GSQL(sConexion)
        lsSQL = " SELECT   * from katios with(nolock) "
        lsSQL = lsSQL & " where IdKatios='" & Replace(isIdKatios, "'", "''") & "' for xml raw,type "
        ' Only lnResp decides the outcome. On 0, gsConexion keeps the resolved connection; on
        ' anything else it stays empty.
        xResp = loSQL.sql_SeleccionRegistrosXML(lsSQL, lnResp, lsError)
        gsConexion = ""
        If lnResp = 0 Then
            gsConexion = sConexion
        End If
    End Sub
    ''' <summary>
    ''' Sets up only the storage and leaves the id and connection unset. This suits callers that
    ''' need only formatoNumero or ptTransformarXml.
    ''' </summary>
    Public Sub New()
        aoStorage = New Storage().getStorage()
    End Sub
    ''' <summary>
    ''' Parses with CDbl, which follows the current culture, then formats with the invariant
    ''' culture. The output always uses "," for thousands and "." for decimals.
    ''' </summary>
    Public Function formatoNumero(ByVal sValor As String) As String
        Dim dVal As Double
        Dim sVal As String
        Try
            dVal = CDbl(sValor)
            ' Keeps one to two decimals, rounding the rest. 1234.567 gives "1,234.57", 5 gives
            ' "5.0" and 0 gives "0.0".
            sVal = String.Format(CultureInfo.InvariantCulture, "{0:###,###,##0.0#}", dVal)
        Catch ex As Exception
            ' Text that is empty, non-numeric or out of range gives "0.0" instead of an error.
            sVal = "0.0"
        End Try
        Return sVal
    End Function
    ''' <summary>
    ''' Transforms xInsp into HTML with the named stylesheet and writes an A4 PDF from that HTML.
    ''' Both paths are relative to aoStorage.PathBase. Success or failure comes back as a RESPUESTA
    ''' document: ERROR 0, or ERROR 1 with the escaped exception message.
    ''' </summary>
    Public Function ptTransformarXml(ByVal xInsp As XmlDocument, ByVal sXslName As String, ByVal sPathDest As String) As XmlDocument
        Dim objSettings As XsltSettings
        Dim xslResolver As System.Xml.XmlUrlResolver
        Dim xDocResp As XmlDocument
        ' Turns off the XSLT document() function and turns on embedded script blocks in the
        ' stylesheet.
        objSettings = New XsltSettings(False, True)
        xslResolver = New System.Xml.XmlUrlResolver()
        xDocResp = New XmlDocument
        Try
            Dim xslPath As String = aoStorage.PathBase & "\" & sXslName
            Dim strPdf As String = aoStorage.PathBase & "\" & sPathDest
            'Process xml through xslt
            Dim htmlFactory = New Winnovative.PdfConverter()

            htmlFactory.PdfDocumentOptions.PdfPageSize = Winnovative.PdfPageSize.A4
            htmlFactory.PdfDocumentOptions.PdfCompressionLevel = Winnovative.PdfCompressionLevel.Normal
            htmlFactory.PdfDocumentOptions.ShowHeader = False
            htmlFactory.PdfDocumentOptions.ShowFooter = False

            htmlFactory.LicenseKey = ConfigurationManager.AppSettings("pdfLicense")

            Dim objTrans As XslCompiledTransform
            ' The True argument compiles the stylesheet with debug information.
            objTrans = New XslCompiledTransform(True)
            objTrans.Load(xslPath, objSettings, xslResolver)
            Dim sw As StringWriter
            Dim htmlString As String
            sw = New StringWriter()

            ' Writing to a StringWriter gives a UTF-16 XML declaration at the start of the output.
            objTrans.Transform(xInsp, Nothing, sw)
            htmlString = sw.GetStringBuilder().ToString()
            ' Quotes are swapped first. That turns the declaration into the single-quoted form
            ' that the next Replace strips, so the two lines cannot change order.
            htmlString = htmlString.Replace(ControlChars.Quote, "'")
            htmlString = htmlString.Replace("<?xml version='1.0' encoding='utf-16'?>", "")
            sw.Close()

            ' Overwrites or creates strPdf. Any converter or licence failure falls through to the
            ' ERROR 1 response.
            htmlFactory.SavePdfFromHtmlStringToFile(htmlString, strPdf)
            sw.Dispose()

            objSettings = Nothing
            xslResolver = Nothing
            htmlFactory = Nothing
            htmlString = String.Empty
            objTrans = Nothing

            xDocResp.LoadXml("<RESPUESTA><ERROR>0</ERROR><DESCRIPCION>Generacion Exitosa</DESCRIPCION></RESPUESTA>")

        Catch EX As Exception
            xDocResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(EX.Message) & "</DESCRIPCION></RESPUESTA>")
        End Try
        Return xDocResp
    End Function
    ''' <summary>
    ''' Registers an uploaded file. It checks the company and the path, picks a stored name, copies
    ''' the file to the SYNC folder when running locally, moves it into storage and records it.
    ''' ERROR 1 means an unknown IdKatios, ERROR 2 a bad path or a failed copy. Otherwise it returns
    ''' whatever FRNKatios.insertUpdateArchivo returns.
    ''' </summary>
    Public Function insertUpdateArchivoLocal(ByVal isNDoc As String, ByVal isIdKatios As String, _
                               ByVal isTipo As String, ByVal isMemo As String, _
                               ByVal isFecha As String, ByVal isPath As String, ByVal isPathLocal As String, _
                               ByVal carpetaRaiz As String, _
                               Optional ByVal isNInterno As String = "", _
                               Optional ByVal isExtension As String = "", _
                               Optional ByVal isTDoc As String = "", _
                               Optional ByVal isFechaMod As String = "", _
                               Optional ByVal isNombre As String = "", _
                               Optional ByVal isTag As String = "", _
                               Optional ByVal isTipoProd As String = "", _
                               Optional ByVal isIdProducto As String = "", _
                               Optional ByVal isOrigen As String = "", _
                               Optional ByVal isTipoEjecucion As String = "", _
                               Optional ByVal isKAsociada As String = "") As XmlDocument
        Dim sEstado As String
        Dim loFRNKatios As FRNKatios
        loFRNKatios = New FRNKatios(isIdKatios)
        Dim xDocResp As New XmlDocument()
        ' Uses the pathBaseImg root, not pathBase, so isPathLocal is resolved under the image
        ' folder.
        Dim aoStorage2 As ABSStorage = New Storage().getStorage(ConfigurationManager.AppSettings("pathBaseImg").ToString(), ConfigurationManager.AppSettings("URLStorage").ToString())
        Dim sNombre As String = ""
        Dim sPathImg As String = ConfigurationManager.AppSettings("SYNC").ToString()
        Dim sCarpetas As String
        Dim sPathArc As String
        Dim fileInf As System.IO.FileInfo
        Dim lnTamano As Int64
        sCarpetas = ""
        sPathArc = ""
        lnTamano = 0
        ' Normalises separators so the prefix stripping below matches paths sent with "/".
        isPath = isPath.Replace("/", "\")
        ' An empty Idkatios after loading means the company was not found.
        If loFRNKatios.Idkatios <> "" Then
            sEstado = "EXITO"
            ' Rejects an isPathLocal that escapes the base folder, for example through "..\",
            ' before the file is touched.
            If Not rutaDentroDe(aoStorage2.PathBase, aoStorage2.PathBase & "\" & isPathLocal) Then
                xDocResp.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>Ruta fuera de la carpeta base</DESCRIPCION></RESPUESTA>")
                Return xDocResp
            End If
            ' Removes the person prefix, then every backslash. For example,
            ' "Persona\CC\123\Cliente\Fotos\" with TDoc "CC" and NDoc "123" gives "Fotos", which
            ' is passed to the name lookup.
            If isNDoc.Trim.Length > 0 AndAlso isTDoc.Trim.Length > 0 Then
                sPathArc = isPath.Replace("Persona\" + isTDoc + "\" + isNDoc + "\" + "Cliente\", "")
                sPathArc = sPathArc.Replace("\", "")
                sNombre = loFRNKatios.getNombreImagenPersona(isTDoc, isNDoc, isTipoEjecucion, sPathArc, "Cliente")
            End If
            ' Same stripping for products. It runs after the person branch, so when both sets of
            ' fields are given, the product name wins.
            If isTipoProd.Trim.Length > 0 AndAlso isIdProducto.Trim.Length > 0 Then
                sPathArc = isPath.Replace("Producto\" + isKAsociada + "\" + isTipoProd + "\" + isIdProducto + "\", "")
                sPathArc = sPathArc.Replace("\", "")
                sNombre = loFRNKatios.getNombreImagenProducto(isTipoProd, isIdProducto, isTipoEjecucion, sPathArc, isKAsociada)
            End If
            ' Only in local execution is a copy kept under SYNC\carpetaRaiz\IdKatios\isPath.
            If ConfigurationManager.AppSettings("TipoEjecucion").ToString.Equals("1") Then
                Dim sTmp2 As String
                Dim sCarpetasTemp As String
                Try
                    ' The target is checked against the SYNC root after joining, because isPath
                    ' and carpetaRaiz come from the caller.
                    sTmp2 = (sPathImg + "\" + carpetaRaiz & "\" & isIdKatios & "\" & isPath & "\" + sNombre + isExtension).Replace("/", "\")
                    If Not rutaDentroDe(sPathImg, sTmp2) Then
                        xDocResp.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>Ruta fuera de la carpeta base</DESCRIPCION></RESPUESTA>")
                        Return xDocResp
                    End If
                    sCarpetasTemp = ""
                    ' Stops at Length - 2, so each parent folder is created but the file name
                    ' segment is not.
                    For ind = 0 To sTmp2.Split("\").Length - 2
                        sCarpetasTemp = sCarpetasTemp & sTmp2.Split("\").GetValue(ind).ToString() & "/"
                        If Not Directory.Exists(sCarpetasTemp) Then
                            Directory.CreateDirectory(sCarpetasTemp)
                        End If
                    Next
                    ' File.Copy without overwrite fails on an existing target, so any previous
                    ' copy is deleted first.
                    If File.Exists(rutaLocal(sTmp2)) Then
                        File.Delete(rutaLocal(sTmp2))
                    End If
                    File.Copy(aoStorage2.PathBase & "\" & isPathLocal, sTmp2)
                Catch ex As Exception
                    xDocResp.LoadXml("<RESPUESTA><ERROR>2</ERROR><DESCRIPCION>" & System.Security.SecurityElement.Escape(ex.Message) & "</DESCRIPCION></RESPUESTA>")
                    Return xDocResp
                End Try
            End If
            ' The size is read before moveFile, while the file is still at its local path.
            fileInf = My.Computer.FileSystem.GetFileInfo(aoStorage2.PathBase & "\" & isPathLocal)
            lnTamano = fileInf.Length
            ' Flattens the path into one key under SpoolImagenes by turning separators into "-".
            ' For example, "Img\K1\Persona\Fotos\F1.jpg" becomes
            ' "SpoolImagenes/Img-K1-Persona-Fotos-F1.jpg", and a doubled separator from a trailing
            ' slash collapses to one "-".
            aoStorage2.moveFile(aoStorage2.PathBase & "\" & isPathLocal, "SpoolImagenes/" + (carpetaRaiz & "\" & isIdKatios.Trim() + "\" & isPath + "\" + sNombre + isExtension).Replace("\", "-").Replace("/", "-").Replace("--", "-"), sNombre)
            ' The database record stores the generated name plus extension and the measured size,
            ' not the uploaded file name.
            xDocResp = loFRNKatios.insertUpdateArchivo(isNDoc, isIdKatios, isTipo, _
                                                       isMemo, isFecha, isPath, _
                                                       isNInterno, isExtension, isTDoc, _
                                                       isFechaMod, sNombre + isExtension, isTag, isTipoProd, isIdProducto, _
                                                       isOrigen, isTipoEjecucion, _
                                                       isKAsociada, lnTamano)
        Else
            sEstado = "FALLO"
            xDocResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>")
        End If
        Return xDocResp
    End Function
    ''' <summary>
    ''' True when sRuta, after full normalisation, lies under sBase.
    ''' </summary>
    Private Function rutaDentroDe(ByVal sBase As String, ByVal sRuta As String) As Boolean
        Try
            ' A trailing separator is forced so that a sibling such as "C:\base2" does not count
            ' as inside "C:\base".
            Dim sBaseFull As String = Path.GetFullPath(rutaLocal(sBase & "\"))
            If Not sBaseFull.EndsWith(Path.DirectorySeparatorChar) Then
                sBaseFull = sBaseFull & Path.DirectorySeparatorChar
            End If
            ' GetFullPath resolves ".." segments before the prefix test. The comparison ignores
            ' case, as Windows paths do.
            Return Path.GetFullPath(rutaLocal(sRuta)).StartsWith(sBaseFull, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            ' Any path that cannot be normalised counts as outside, so callers reject it.
            Return False
        End Try
    End Function
End Class
