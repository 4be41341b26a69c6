Option Explicit On
Option Strict Off

Imports System.Xml

''' <summary>
''' Maps path strings relative to gsPathBase onto the local disk. Where a member sets osURL, it
''' usually sets it to the same relative path placed under gsVirtualURL.
''' </summary>
Public Class StorageLocal : Inherits ABSStorage

    ''' <summary>
    ''' Root folder that every relative path is appended to, and the boundary that comprobarRuta
    ''' enforces.
    ''' </summary>
    Private gsPathBase As String
    ''' <summary>
    ''' Prefix used to build the osURL values handed back to callers.
    ''' </summary>
    Private gsVirtualURL As String

    Public Overrides Property PathBase As String
        Get
            Return gsPathBase
        End Get
        Set(value As String)
            gsPathBase = value
        End Set
    End Property

    Public Overrides Property VirtualURL As String
        Get
            Return gsVirtualURL
        End Get
        Set(value As String)
            gsVirtualURL = value
        End Set
    End Property

    ''' <summary>
    ''' The osURL argument here is ByVal and becomes the virtual prefix; it is not written back to
    ''' the caller.
    ''' </summary>
    Public Sub New(ByVal isPath As String, ByVal osURL As String)
        gsPathBase = isPath
        gsVirtualURL = osURL
    End Sub

    ''' <summary>
    ''' Resolves both the base and the combined path with GetFullPath, which collapses ".."
    ''' segments, and throws unless the result begins with the base. The trailing "/" on the base
    ''' stops a sibling folder from passing as a prefix. For example, with base "C:\data", the path
    ''' "..\data2\a.xml" resolves to "C:\data2\a.xml", which does not start with "C:\data\", so it
    ''' is rejected. The comparison ignores case.
    ''' </summary>
    Private Sub comprobarRuta(ByVal isPath As String)
        Dim sBase As String = System.IO.Path.GetFullPath(gsPathBase & "/")
        Dim sRuta As String = System.IO.Path.GetFullPath(gsPathBase & "/" & isPath)
        If Not sRuta.StartsWith(sBase, System.StringComparison.OrdinalIgnoreCase) Then
            Throw New System.UnauthorizedAccessException("La ruta queda fuera de la carpeta base: " & isPath)
        End If
    End Sub

    ''' <summary>
    ''' The base check runs before anything else. osURL is assigned only after Load succeeds, so a
    ''' missing or malformed file leaves it unchanged.
    ''' </summary>
    Public Overrides Function getXML(ByVal isPath As String, ByRef osURL As String) As System.Xml.XmlDocument

        Try
            comprobarRuta(isPath)
            Dim oResult As XmlDocument
            oResult = New XmlDocument
            oResult.Load(gsPathBase & "/" & isPath)

            osURL = gsVirtualURL & "/" & isPath

            Return oResult

        Catch ex As Exception
            Throw ex
        End Try

    End Function


    ''' <summary>
    ''' When the file is absent, returns False and leaves osURL untouched.
    ''' </summary>
    Public Overrides Function existe(ByVal isPath As String, ByRef osURL As String) As Boolean
        Try
            comprobarRuta(isPath)
            If System.IO.File.Exists(gsPathBase & "/" & isPath) Then

                osURL = gsVirtualURL & "/" & isPath
                Return True

            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Deletes the folder recursively, including all its contents. Returns False without touching
    ''' osURL if the folder does not exist.
    ''' </summary>
    Public Overrides Function delDirectory(isPath As String, ByRef osURL As String) As Boolean

        Try
            comprobarRuta(isPath)
            If System.IO.Directory.Exists(gsPathBase & "/" & isPath) Then

                System.IO.Directory.Delete(gsPathBase & "/" & isPath, True)
                osURL = gsVirtualURL & "/" & isPath
                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Overrides Function existeDirectorio(ByVal isPath As String, ByRef osURL As String) As Boolean
        Try
            comprobarRuta(isPath)
            If System.IO.Directory.Exists(gsPathBase & "/" & isPath) Then

                osURL = gsVirtualURL & "/" & isPath
                Return True

            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Any existing destination file is deleted first because ZipFile.CreateFromDirectory fails
    ''' when the target already exists. osURL is never set here.
    ''' </summary>
    Public Overrides Function crearZip(isPathOrigen As String, isPathDestino As String, ByRef osURL As String) As Boolean
        Try
            comprobarRuta(isPathOrigen)
            comprobarRuta(isPathDestino)
            If System.IO.File.Exists(gsPathBase & "/" & isPathDestino) Then
                ' borramos el fichero para crearlo de nuevo
                System.IO.File.Delete(gsPathBase & "/" & isPathDestino)

            End If
            System.IO.Compression.ZipFile.CreateFromDirectory(gsPathBase & "/" & isPathOrigen, gsPathBase & "/" & isPathDestino)
            Return True
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Differs from existe by returning the physical disk path in osURL instead of the virtual URL.
    ''' </summary>
    Public Overrides Function existeFisico(ByVal isPath As String, ByRef osURL As String) As Boolean
        Try
            comprobarRuta(isPath)
            If System.IO.File.Exists(gsPathBase & "/" & isPath) Then

                osURL = gsPathBase & "/" & isPath
                Return True

            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Copies rather than moves, and the source is left in place. sNombre becomes a file name, so
    ''' it is rejected if rooted. The final "&lt;destination&gt;/&lt;sNombre&gt;.TIF" path is also
    ''' checked, which catches ".." segments inside sNombre.
    ''' </summary>
    Public Overrides Sub moveFolder(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String, ByVal sNombre As String)
        Try
            comprobarRuta(isPathOrigen)
            comprobarRuta(isPathDestino)
            If System.IO.Path.IsPathRooted(sNombre) Then
                Throw New System.UnauthorizedAccessException("La ruta queda fuera de la carpeta base: " & sNombre)
            End If
            comprobarRuta(isPathDestino & "/" & sNombre & ".TIF")
            DirectoryCopy(gsPathBase & "/" & isPathOrigen, gsPathBase & "/" & isPathDestino, True, sNombre)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Creates destDirName if needed and copies just one file of each folder there, renamed to
    ''' sNombre.TIF. It then recurses into each subfolder, mirroring the folder tree under the
    ''' destination.
    ''' </summary>
    Private Sub DirectoryCopy(ByVal sourceDirName As String, ByVal destDirName As String, ByVal copySubDirs As Boolean, ByVal sNombre As String)
        Try
            ' Get the subdirectories for the specified directory.
            Dim dir As System.IO.DirectoryInfo = New System.IO.DirectoryInfo(sourceDirName)
            Dim dirs() As System.IO.DirectoryInfo = dir.GetDirectories()

            If Not dir.Exists Then
                Throw New System.IO.DirectoryNotFoundException("Source directory does not exist or could not be found: " & sourceDirName)
            End If

            ' If the destination directory doesn't exist, create it. 
            If Not System.IO.Directory.Exists(destDirName) Then
                System.IO.Directory.CreateDirectory(destDirName)
            End If

            ' Get the files in the directory and copy the first one to the new location.
            Dim files() As System.IO.FileInfo = dir.GetFiles()
            Dim file As System.IO.FileInfo
            Dim TempPath As String
            ' Exit For stops after the first entry returned by GetFiles. Passing False to CopyTo
            ' makes the copy throw if sNombre.TIF already exists in that folder.
            For Each file In files
                TempPath = System.IO.Path.Combine(destDirName, sNombre & ".TIF")
                file.CopyTo(TempPath, False)
                Exit For
            Next

            ' If copying subdirectories, copy them and their contents to new location.
            If copySubDirs Then
                Dim subdir As System.IO.DirectoryInfo
                For Each subdir In dirs
                    DirectoryCopy(subdir.FullName, System.IO.Path.Combine(destDirName, subdir.Name), copySubDirs, sNombre)
                Next subdir
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Before saving, the path is split on "\" and each parent prefix is created. For example, base
    ''' "C:\data" with "a\b\f.xml" gives five parts, and iDepth 0 to 3 builds "C:\", "C:\data\",
    ''' "C:\data\a\" and "C:\data\a\b\". The last part, the file name, is excluded by the "- 2"
    ''' bound. Only "\" separates folders here, and osURL is joined with "\".
    ''' </summary>
    Public Overrides Sub putXML(ByVal xDocumento As System.Xml.XmlDocument, ByVal isPath As String, ByRef osURL As String)
        Try
            comprobarRuta(isPath)
            Dim sPath As String = gsPathBase & "\" & isPath

            Dim iDepth As Integer
            Dim sTemp As String = String.Empty
            For iDepth = 0 To sPath.Split("\").Length - 2
                sTemp = sTemp & sPath.Split("\").GetValue(iDepth).ToString & "\"
                If Not System.IO.Directory.Exists(sTemp) Then System.IO.Directory.CreateDirectory(sTemp)
            Next
            xDocumento.Save(gsPathBase & "\" & isPath)

            osURL = gsVirtualURL & "\" & isPath
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Combines the folder with the base and returns the top-level file paths with that prefix
    ''' included, not relative names.
    ''' </summary>
    Public Overrides Function getFilesFolder(ByVal carpetaPlantilas As String) As String()

        comprobarRuta(carpetaPlantilas)
        Dim sPath As String = gsPathBase & "/" & carpetaPlantilas

        Return System.IO.Directory.GetFiles(sPath)

    End Function

    Public Overrides Function getFileNameWithoutExtension(ByVal File As String) As String
        Return System.IO.Path.GetFileNameWithoutExtension(File)
    End Function

    ''' <summary>
    ''' TextFieldParser is used only for ReadToEnd, decoding with the system default encoding. osURL
    ''' is set before the read, so it is assigned even if reading then fails.
    ''' </summary>
    Public Overrides Function getString(ByVal isPath As String, ByRef osURL As String) As String

        Try
            comprobarRuta(isPath)
            Using myReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(gsPathBase & "/" & isPath, System.Text.Encoding.Default)
                osURL = gsVirtualURL & "/" & isPath
                Return myReader.ReadToEnd
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' The True argument opens the file in append mode, creating it if absent, and WriteLine adds a
    ''' line break after each call. Parent folders are not created.
    ''' </summary>
    Public Overrides Sub putString(ByVal sTexto As String, ByVal isPath As String, ByRef osURL As String)

        Try
            comprobarRuta(isPath)
            Using sw As New System.IO.StreamWriter(gsPathBase & "/" & isPath, True)
                sw.WriteLine(sTexto)
            End Using
            osURL = gsVirtualURL & "/" & isPath
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Neither path is prefixed with gsPathBase or passed to comprobarRuta, so callers give paths
    ''' that resolve on their own. osURL is never set.
    ''' </summary>
    Public Overrides Function extractFiles(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String) As Boolean
        Dim bResult As Boolean = False
        Try
            System.IO.Compression.ZipFile.ExtractToDirectory(isPathOrigen, isPathDestino)
            bResult = True
        Catch ex As Exception
            Throw ex
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' The file is decoded with the system default encoding and re-encoded as UTF-8. As a result,
    ''' the stream's bytes can differ from the file's bytes for non-ASCII text.
    ''' </summary>
    Public Overrides Function getStream(ByVal isPath As String, ByRef osURL As String) As System.IO.MemoryStream

        Try
            comprobarRuta(isPath)
            Dim sFile As String = String.Empty
            Dim oMStream As System.IO.MemoryStream
            Using myReader As New Microsoft.VisualBasic.FileIO.TextFieldParser(gsPathBase & "/" & isPath, System.Text.Encoding.Default)
                sFile = myReader.ReadToEnd
            End Using

            oMStream = New System.IO.MemoryStream(System.Text.UTF8Encoding.UTF8.GetBytes(sFile))
            osURL = gsVirtualURL & "/" & isPath
            Return oMStream
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' SetLength sizes the memory stream to the file, and Read writes straight into its underlying
    ''' buffer. Position stays at 0, so the caller can read from the start. Fix truncates the Long
    ''' length for the Integer count. osURL is never set.
    ''' </summary>
    Public Overrides Function getFileStream(ByVal isPath As String, ByRef osURL As String) As System.IO.MemoryStream
        Try
            Dim oResult As New System.IO.MemoryStream
            Dim Datos As String = gsPathBase & "/" & isPath
            comprobarRuta(isPath)
            Using fsDatos As System.IO.FileStream = System.IO.File.OpenRead(Datos)

                oResult.SetLength(fsDatos.Length)
                ' read from the file and write the data to the MemoryStream
                fsDatos.Read(oResult.GetBuffer, 0, Fix(fsDatos.Length))

            End Using
            Return oResult
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' File.Create truncates or creates the target. WriteTo writes the whole buffer whatever the
    ''' stream's Position is, and the Finally block closes the file even if writing fails.
    ''' </summary>
    Public Overrides Sub putStream(ByVal oMStream As System.IO.MemoryStream, ByVal isPath As String, ByRef osURL As String)
        Try
            comprobarRuta(isPath)
            Dim fsUpload As System.IO.FileStream
            fsUpload = System.IO.File.Create(gsPathBase & "/" & isPath)
            Try
                oMStream.WriteTo(fsUpload)
                fsUpload.Flush()
            Finally
                fsUpload.Close()
            End Try
            osURL = gsVirtualURL & "/" & isPath
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Like putStream, FileMode.Create overwrites any existing file, but osURL is left unset and
    ''' parent folders must already exist.
    ''' </summary>
    Public Overrides Sub putStreamData(ByVal oMStream As System.IO.MemoryStream, ByVal isPath As String, ByRef osURL As String)
        Dim sFichero As String = gsPathBase & "\" & isPath
        comprobarRuta(isPath)
        Using fsFichero As System.IO.FileStream = New System.IO.FileStream(sFichero, System.IO.FileMode.Create, System.IO.FileAccess.Write)
            oMStream.WriteTo(fsFichero)
        End Using
    End Sub

    ''' <summary>
    ''' Only the destination sits under the base. isPathOrigen is used as given. "/" is turned into
    ''' "\" so the folder loop splits every segment and creates each parent. An existing destination
    ''' is deleted first because File.Move throws when the target exists.
    ''' </summary>
    Public Overrides Sub moveFile(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String)

        Dim sRutaDestino As String = gsPathBase & "\" & isPathDestino
        comprobarRuta(isPathDestino)
        sRutaDestino = sRutaDestino.Replace("/", "\")

        Dim iDepth As Integer
        Dim sTemp As String = String.Empty
        Try
            For iDepth = 0 To sRutaDestino.Split("\").Length - 2
                sTemp = sTemp & sRutaDestino.Split("\").GetValue(iDepth).ToString & "\"

                If Not System.IO.Directory.Exists(sTemp) Then System.IO.Directory.CreateDirectory(sTemp)
            Next
            If System.IO.File.Exists(sRutaDestino) Then System.IO.File.Delete(sRutaDestino)

            System.IO.File.Move(isPathOrigen, sRutaDestino)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Follows the same steps as moveFile, creating parent folders and removing any existing
    ''' target, but finishes with File.Copy so the source remains.
    ''' </summary>
    Public Overrides Sub copyFile(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String)

        Dim sRutaDestino As String = gsPathBase & "\" & isPathDestino
        comprobarRuta(isPathDestino)
        sRutaDestino = sRutaDestino.Replace("/", "\")

        Dim iDepth As Integer
        Dim sTemp As String = String.Empty
        Try
            For iDepth = 0 To sRutaDestino.Split("\").Length - 2
                sTemp = sTemp & sRutaDestino.Split("\").GetValue(iDepth).ToString & "\"

                If Not System.IO.Directory.Exists(sTemp) Then System.IO.Directory.CreateDirectory(sTemp)
            Next
            If System.IO.File.Exists(sRutaDestino) Then System.IO.File.Delete(sRutaDestino)

            System.IO.File.Copy(isPathOrigen, sRutaDestino)

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Deleting a file that does not exist does nothing and raises no error. osURL is never set.
    ''' </summary>
    Public Overrides Sub DelFile(ByVal isPathOrigen As String, ByRef osURL As String)

        Dim sRutaOrigen As String = gsPathBase & "/" & isPathOrigen
        comprobarRuta(isPathOrigen)
        Dim sTemp As String = String.Empty
        Try
            If System.IO.File.Exists(sRutaOrigen) Then System.IO.File.Delete(sRutaOrigen)
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Directory.CreateDirectory also creates any missing intermediate folders, so nested paths
    ''' need no loop here.
    ''' </summary>
    Public Overrides Sub CreateDirectory(ByVal isPathCreate As String, ByRef osURL As String)

        Dim sRutaOrigen As String = gsPathBase & "/" & isPathCreate
        comprobarRuta(isPathCreate)
        Dim sTemp As String = String.Empty

        Try
            If Not System.IO.Directory.Exists(sRutaOrigen) Then System.IO.Directory.CreateDirectory(sRutaOrigen)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Class
