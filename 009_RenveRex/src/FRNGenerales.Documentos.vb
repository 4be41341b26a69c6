Option Strict Off
Imports System.Configuration
Imports System.IO
Imports System.Web
Imports System.Xml
Imports PrisaDex

''' <summary>
''' Members that Documentos calls on FRNGenerales and that no other piece holds: filing an
''' uploaded file in the company's document store (the SYNC folder and the FileSystem table),
''' as insertUpdateArchivoLocal files one already on disk.
''' </summary>
Partial Public Class FRNGenerales

    ''' <summary>
    ''' Files oPostedFile where oFileSystem says, under the next name of its folder
    ''' (Carpeta_NDoc_N), and records it in FileSystem; DESCRIPCION holds the file's path. When
    ''' ibUnificar is set and the file is a PDF document (isTipoArchivo "1" or "TRUE"), the file only
    ''' waits in SYNC\tmp\isGuid, whose path DESCRIPCION gives, for saveFileToSystemUnificado.
    ''' </summary>
    Public Function saveFileToSystem(ByVal oPostedFile As HttpPostedFile, ByVal oFileSystem As CFileSystem, ByVal isIdKatios As String,
                                     ByVal isTipoArchivo As String, ByVal ibUnificar As Boolean, ByVal isGuid As String) As XmlDocument
        Dim xDocResp As New XmlDocument()
        Dim loFRNKatios As New FRNKatios(isIdKatios)
        If loFRNKatios.Idkatios = "" Then
            xDocResp.LoadXml("<RESPUESTA><ERROR>1</ERROR><DESCRIPCION>Idkatios No Existe</DESCRIPCION></RESPUESTA>")
            Return xDocResp
        End If
        Dim sExtension As String = Path.GetExtension(oPostedFile.FileName)
        Try
            If ibUnificar AndAlso (isTipoArchivo = "1" OrElse UCase(isTipoArchivo) = "TRUE") Then
                Dim sCarpeta As String = rutaLocal(ConfigurationManager.AppSettings("SYNC").ToString() & "\tmp\" & isGuid)
                Directory.CreateDirectory(sCarpeta)
                ' The files are joined in the order they came in.
                Dim iOrden As Integer = Directory.GetFiles(sCarpeta).Length + 1
                oPostedFile.SaveAs(Path.Combine(sCarpeta, iOrden.ToString("000") & sExtension))
                Return respuesta("0", sCarpeta)
            End If
            Dim sDestino As String = destinoArchivo(loFRNKatios, oFileSystem, isIdKatios, sExtension)
            If sDestino = "" Then Return respuesta("2", "Ruta fuera de la carpeta base")
            oPostedFile.SaveAs(sDestino)
            Return registrarArchivo(loFRNKatios, oFileSystem, isIdKatios, sDestino, sExtension)
        Catch ex As Exception
            Return respuesta("2", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Joins the PDFs that saveFileToSystem left in isCarpeta, in order, into one PDF filed and
    ''' recorded as saveFileToSystem files one, and removes the folder.
    ''' </summary>
    Public Function saveFileToSystemUnificado(ByVal oFileSystem As CFileSystem, ByVal isIdKatios As String, ByVal isCarpeta As String) As XmlDocument
        Dim loFRNKatios As New FRNKatios(isIdKatios)
        If loFRNKatios.Idkatios = "" Then Return respuesta("1", "Idkatios No Existe")
        Try
            Dim aArchivos As String() = Directory.GetFiles(isCarpeta, "*.pdf")
            If aArchivos.Length = 0 Then Return respuesta("3", "No hay documentos PDF para unificar")
            Array.Sort(aArchivos)
            Dim oPDFMerge As New Winnovative.PDFMerge.PDFMerge
            For Each sArchivo As String In aArchivos
                oPDFMerge.AppendPDFFile(sArchivo)
            Next
            Dim sDestino As String = destinoArchivo(loFRNKatios, oFileSystem, isIdKatios, ".pdf")
            If sDestino = "" Then Return respuesta("2", "Ruta fuera de la carpeta base")
            oPDFMerge.SaveMergedPDFToFile(sDestino)
            Directory.Delete(isCarpeta, True)
            Return registrarArchivo(loFRNKatios, oFileSystem, isIdKatios, sDestino, ".pdf")
        Catch ex As Exception
            Return respuesta("2", ex.Message)
        End Try
    End Function

    ' The name, as insertUpdateArchivoLocal gives it: the next of the person's or the product's
    ' folder, else the one oFileSystem brings, else the original file's.
    Private Function nombreArchivo(ByVal loFRNKatios As FRNKatios, ByVal oFS As CFileSystem, ByVal isPath As String) As String
        Dim sNombre As String = Path.GetFileNameWithoutExtension(If(oFS.Nombre, ""))
        Dim sPathArc As String
        If If(oFS.NDoc, "").Trim.Length > 0 AndAlso If(oFS.TDoc, "").Trim.Length > 0 Then
            sPathArc = isPath.Replace("Persona\" + oFS.TDoc + "\" + oFS.NDoc + "\" + "Cliente\", "").Replace("\", "")
            sNombre = loFRNKatios.getNombreImagenPersona(oFS.TDoc, oFS.NDoc, oFS.TipoEjecucion, sPathArc, "Cliente")
        End If
        If If(oFS.TipoProducto, "").Trim.Length > 0 AndAlso If(oFS.IdProducto, "").Trim.Length > 0 Then
            sPathArc = isPath.Replace("Producto\" + oFS.KAsociada + "\" + oFS.TipoProducto + "\" + oFS.IdProducto + "\", "").Replace("\", "")
            sNombre = loFRNKatios.getNombreImagenProducto(oFS.TipoProducto, oFS.IdProducto, oFS.TipoEjecucion, sPathArc, oFS.KAsociada)
        End If
        If sNombre = "" Then sNombre = Path.GetFileNameWithoutExtension(If(oFS.NombreOriginal, "archivo"))
        Return sNombre
    End Function

    ' SYNC\CarpetaRaiz\IdKatios\Path\Nombre.ext, its folders made; "" when it leaves SYNC.
    Private Function destinoArchivo(ByVal loFRNKatios As FRNKatios, ByVal oFS As CFileSystem, ByVal isIdKatios As String, ByVal isExtension As String) As String
        Dim sPathSync As String = ConfigurationManager.AppSettings("SYNC").ToString()
        Dim sPath As String = If(oFS.Path, "").Replace("/", "\")
        oFS.Nombre = nombreArchivo(loFRNKatios, oFS, sPath)
        Dim sDestino As String = sPathSync & "\" & oFS.CarpetaRaiz & "\" & isIdKatios.Trim() & "\" & sPath & "\" & oFS.Nombre & isExtension
        If Not rutaDentroDe(sPathSync, sDestino) Then Return ""
        sDestino = rutaLocal(sDestino)
        Directory.CreateDirectory(Path.GetDirectoryName(sDestino))
        If File.Exists(sDestino) Then File.Delete(sDestino)
        Return sDestino
    End Function

    Private Function registrarArchivo(ByVal loFRNKatios As FRNKatios, ByVal oFS As CFileSystem, ByVal isIdKatios As String, ByVal isDestino As String, ByVal isExtension As String) As XmlDocument
        Dim xDocResp As XmlDocument = loFRNKatios.insertUpdateArchivo(oFS.NDoc, isIdKatios, oFS.Tipo, oFS.Memo, oFS.Fecha, If(oFS.Path, "").Replace("/", "\"),
                                                                      oFS.NInterno, isExtension, oFS.TDoc, oFS.FechaModificacion, oFS.Nombre & isExtension,
                                                                      oFS.Tag, oFS.TipoProducto, oFS.IdProducto, oFS.Origen, oFS.TipoEjecucion,
                                                                      oFS.KAsociada, New FileInfo(isDestino).Length)
        If xDocResp.SelectSingleNode("/RESPUESTA/ERROR") IsNot Nothing AndAlso xDocResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText = "0" Then
            Return respuesta("0", isDestino)
        End If
        Return xDocResp
    End Function

    ' The code writes Windows paths; on this machine the separator is the system's.
    Private Shared Function rutaLocal(ByVal sRuta As String) As String
        Dim sLocal As String = sRuta.Replace("\", Path.DirectorySeparatorChar).Replace("/", Path.DirectorySeparatorChar)
        Dim sDoble As String = Path.DirectorySeparatorChar & Path.DirectorySeparatorChar
        While sLocal.Contains(sDoble)
            sLocal = sLocal.Replace(sDoble, Path.DirectorySeparatorChar)
        End While
        Return sLocal
    End Function

    Private Shared Function respuesta(ByVal sError As String, ByVal sDescripcion As String) As XmlDocument
        Dim xDocResp As New XmlDocument()
        xDocResp.LoadXml("<RESPUESTA><ERROR/><DESCRIPCION/></RESPUESTA>")
        xDocResp.SelectSingleNode("/RESPUESTA/ERROR").InnerText = sError
        xDocResp.SelectSingleNode("/RESPUESTA/DESCRIPCION").InnerText = sDescripcion
        Return xDocResp
    End Function

End Class
