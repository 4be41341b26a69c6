Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.Blob
Imports System.IO
Imports System.Xml
Imports Microsoft.WindowsAzure
Imports System.Text
Imports System.IO.Compression

''' <summary>
''' Each call parses the storage setting again and builds a new client. PathBase is the container
''' name and also a segment of every returned address. For example, VirtualURL "B", PathBase "docs"
''' and path "a\b.xml" give the address "B/docs/a/b.xml".
''' </summary>
Public Class StorageCloud
    Inherits ABSStorage


    Private gsPathBase As String
    Public Overrides Property PathBase() As String
        Get
            Return gsPathBase
        End Get
        Set(value As String)
            gsPathBase = value
        End Set
    End Property

    Overrides Function extractFiles(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String) As Boolean
        Return True
    End Function
    Private gsVirtualURL As String
    Public Overrides Property VirtualURL() As String
        Get
            Return gsVirtualURL
        End Get
        Set(value As String)
            gsVirtualURL = value
        End Set
    End Property

    ''' <summary>
    ''' isPath becomes the container name for every operation and osURL the base of every returned
    ''' address. Neither is checked here, so a bad container name only fails at the first storage
    ''' call.
    ''' </summary>
    Public Sub New(ByVal isPath As String, ByVal osURL As String)
        gsPathBase = isPath
        gsVirtualURL = osURL

    End Sub

    Overrides Function getXML(ByVal isPath As String, ByRef osURL As String) As System.Xml.XmlDocument
        Try
            Dim xDocumento As New XmlDocument
            'Leer el archivo de configuracion
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPath = isPath.Replace("\", "/")

            ' Retrieve reference to a blob named path.
            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPath)

            ' The whole blob is held in memory before parsing.
            Dim oMem As New MemoryStream()
            blockBlob.DownloadToStream(oMem)
            ' Decoding as UTF-8 matches how putXML writes the document.
            Dim sXML As String = Encoding.UTF8.GetString(oMem.ToArray())
            xDocumento.LoadXml(sXML)
            ' osURL is assigned only after download and parsing succeed. On any exception the
            ' caller's value is left as it was.
            osURL = gsVirtualURL + "/" + gsPathBase + "/" + isPath
            Return xDocumento
        Catch err As Exception
            Throw err
        End Try
    End Function


    Overrides Function existe(ByVal isPath As String, ByRef osURL As String) As Boolean
        Try
            Dim xDocumento As New XmlDocument
            'Leer el archivo de configuracion
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPath = isPath.Replace("\", "/")

            ' Retrieve reference to a blob named path.
            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPath)

            ' This checks for a blob with exactly this name, not a name prefix. osURL is set only
            ' when the blob exists; on False it keeps the caller's value.
            If blockBlob.Exists() Then
                osURL = gsVirtualURL + "/" + gsPathBase + "/" + isPath
                Return True
            Else
                Return False
            End If

        Catch err As Exception
            Throw err
        End Try
    End Function

    Overrides Function existeDirectorio(ByVal isPath As String, ByRef osURL As String) As Boolean
        Try
            Dim xDocumento As New XmlDocument
            'Leer el archivo de configuracion
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPath = isPath.Replace("\", "/")

            ' Retrieve reference to a blob named path.
            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPath)

            ' This is the same exact-name blob check as existe, and a "folder" that exists only as
            ' a prefix of other blob names is also found.
            If blockBlob.Exists() OrElse container.GetDirectoryReference(isPath).ListBlobs().Any() Then
                osURL = gsVirtualURL + "/" + gsPathBase + "/" + isPath
                Return True
            Else
                Return False
            End If

        Catch err As Exception
            Throw err
        End Try
    End Function

    Overrides Function existeFisico(ByVal isPath As String, ByRef osURL As String) As Boolean
        Try
            Dim xDocumento As New XmlDocument
            'Leer el archivo de configuracion
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPath = isPath.Replace("\", "/")

            ' Retrieve reference to a blob named path.
            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPath)

            ' This is the same exact-name blob check as existe.
            If blockBlob.Exists() Then
                osURL = gsVirtualURL + "/" + gsPathBase + "/" + isPath
                Return True
            Else
                Return False
            End If

        Catch err As Exception
            Throw err
        End Try
    End Function


    Overrides Sub putXML(ByVal xDocumento As System.Xml.XmlDocument, ByVal isPath As String, ByRef osURL As String)
        Try
            ' Retrieve storage account from connection string.
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPath = isPath.Replace("\", "/")

            ' Retrieve reference to a blob named path.
            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPath)

            ' GetBytes writes no byte order mark, and getXML reads the bytes back as UTF-8.
            Dim oMem As New MemoryStream(Encoding.UTF8.GetBytes(xDocumento.OuterXml))
            ' UploadFromStream replaces any existing blob content. The new stream starts at
            ' position 0, so the whole document is sent.
            blockBlob.UploadFromStream(oMem)
            osURL = gsVirtualURL + "/" + gsPathBase + "/" + isPath
        Catch err As Exception
            Throw err
        End Try
    End Sub

    Overrides Function getString(ByVal isPath As String, ByRef osURL As String) As String


        Try
            ' Retrieve storage account from connection string.
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPath = isPath.Replace("\", "/")

            ' Retrieve reference to a blob named path.
            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPath)

            ' Unlike getStream, the buffer is turned into text here, so the caller gets no stream
            ' position to manage.
            Dim oMem As New MemoryStream
            blockBlob.DownloadToStream(oMem)
            Dim sString As String = Encoding.UTF8.GetString(oMem.ToArray())
            osURL = gsVirtualURL + "/" + gsPathBase + "/" + isPath
            Return sString
        Catch err As Exception
            Throw err
        End Try
    End Function

    Overrides Sub putString(ByVal sTexto As String, ByVal isPath As String, ByRef osURL As String)
        Try
            ' Retrieve storage account from connection string.
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPath = isPath.Replace("\", "/")

            ' Retrieve reference to a blob named path.
            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPath)

            Dim oMem As New MemoryStream
            ' The existing content must be read first. If the blob does not exist, the download
            ' throws and nothing is uploaded, so appending needs an existing item.
            blockBlob.DownloadToStream(oMem)

            Dim sString As String = Encoding.UTF8.GetString(oMem.ToArray())
            ' The appended text goes directly after the old content with no separator. For
            ' example, "ab" plus "cd" stores "abcd".
            sString = sString + sTexto

            Dim oMem2 As New MemoryStream(Encoding.UTF8.GetBytes(sString))
            ' The whole combined text is uploaded again, replacing the blob. Upload time grows
            ' with the total size, not with the size of the appended text.
            blockBlob.UploadFromStream(oMem2)
            osURL = gsVirtualURL + "/" + gsPathBase + "/" + isPath

        Catch err As Exception
            'Error al crear el archivo
            Throw err
        End Try

    End Sub

    Overrides Function getStream(ByVal isPath As String, ByRef osURL As String) As System.IO.MemoryStream


        Try
            ' Retrieve storage account from connection string.
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPath = isPath.Replace("\", "/")

            ' Retrieve reference to a blob named path.
            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPath)

            Dim oMem As New MemoryStream
            ' After the download the stream position is at the end. Callers must rewind before
            ' reading, although ToArray is unaffected.
            blockBlob.DownloadToStream(oMem)
            osURL = gsVirtualURL + "/" + gsPathBase + "/" + isPath
            Return oMem
        Catch err As Exception
            Throw err
        End Try
    End Function

    Overrides Sub putStream(ByVal oMStream As System.IO.MemoryStream, ByVal isPath As String, ByRef osURL As String)
        Try
            ' Retrieve storage account from connection string.
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPath = isPath.Replace("\", "/")

            ' Retrieve reference to a blob named path.
            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPath)

            ' ToArray copies the whole buffer regardless of the stream position. The bytes then
            ' pass through a UTF-8 string, so the stream must hold UTF-8 text for the stored bytes
            ' to match.
            Dim sString As String = Encoding.UTF8.GetString(oMStream.ToArray())
            Dim oMem As New MemoryStream(Encoding.UTF8.GetBytes(sString))
            blockBlob.UploadFromStream(oMem)
            osURL = gsVirtualURL + "/" + gsPathBase + "/" + isPath

        Catch err As Exception
            Throw err
        End Try
    End Sub

    Overrides Sub moveFile(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String)
        Try
            ' Retrieve storage account from connection string.
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)


            ' Only the destination becomes a blob name. The origin is a local file path and keeps
            ' its separators.
            isPathDestino = isPathDestino.Replace("\", "/")

            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPathDestino)

            ' The local file is opened read-only and uploaded. It is then deleted, and osURL is not
            ' assigned.
            Using fileStream As FileStream = File.OpenRead(isPathOrigen)
                blockBlob.UploadFromStream(fileStream)
            End Using
            File.Delete(isPathOrigen)

        Catch err As Exception
            Throw err
        End Try
    End Sub

    Overrides Sub moveFolder(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String, ByVal sNombre As String)
        Try

            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))


            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()


            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)


            isPathDestino = isPathDestino.Replace("\", "/")

            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPathDestino)

        Catch err As Exception
            Throw err
        End Try
    End Sub

    Overrides Function crearZip(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String) As Boolean


        Return False

    End Function

    Overrides Sub copyFile(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String)
        Try
            ' Retrieve storage account from connection string.
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)


            ' Only the destination becomes a blob name. The origin is a local file path and keeps
            ' its separators.
            isPathDestino = isPathDestino.Replace("\", "/")

            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPathDestino)

            ' The local file is opened read-only and uploaded. An existing blob at the destination
            ' is overwritten, and osURL is not assigned.
            Using fileStream As FileStream = File.OpenRead(isPathOrigen)
                blockBlob.UploadFromStream(fileStream)
            End Using

        Catch err As Exception
            Throw err
        End Try

    End Sub

    Overrides Function getFilesFolder(ByVal carpetaPlantilas As String) As String()

        Return Nothing

    End Function

    Overrides Function getFileNameWithoutExtension(ByVal File As String) As String

        Return Nothing

    End Function

    Overrides Sub putStreamData(ByVal oMStream As System.IO.MemoryStream, ByVal isPath As String, ByRef osURL As String)

    End Sub

    Overrides Function getFileStream(ByVal isPath As String, ByRef osURL As String) As System.IO.MemoryStream

        Return Nothing

    End Function

    Overrides Sub DelFile(ByVal isPathOrigen As String, ByRef osURL As String)

        Try
            ' Retrieve storage account from connection string.
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)


            ' The path is converted the same way as on write, so a path that used backslashes when
            ' stored is still found.
            isPathOrigen = isPathOrigen.Replace("\", "/")

            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPathOrigen)
            ' Delete throws if the blob does not exist. osURL is not assigned.
            blockBlob.Delete()

        Catch err As Exception
            Throw err
        End Try
    End Sub

    Overrides Function delDirectory(ByVal isPath As String, ByRef osURL As String) As Boolean
        Try
            ' Retrieve storage account from connection string.
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPath = isPath.Replace("\", "/")

            ' Retrieve reference to a blob named path.
            Dim blockBlob As CloudBlockBlob = container.GetBlockBlobReference(isPath)

            ' The blob with exactly this name, if any, and every blob whose name starts with this
            ' path are deleted. The method returns True only when no Delete threw.
            blockBlob.DeleteIfExists()
            For Each oItem As IListBlobItem In container.GetDirectoryReference(isPath).ListBlobs(True)
                DirectCast(oItem, ICloudBlob).Delete()
            Next
            Return True
        Catch err As Exception
            Throw err
        End Try
    End Function

    Overrides Sub CreateDirectory(ByVal isPathCreate As String, ByRef osURL As String)
        Try

            ' Retrieve storage account from connection string.
            Dim storageAccount As CloudStorageAccount = CloudStorageAccount.Parse(CloudConfigurationManager.GetSetting("StorageConnectionString"))

            ' Create the blob client.
            Dim blobClient As CloudBlobClient = storageAccount.CreateCloudBlobClient()

            ' Retrieve a reference to a container.
            Dim container As CloudBlobContainer = blobClient.GetContainerReference(gsPathBase)

            'La ruta queremos que sea con barras 
            isPathCreate = isPathCreate.Replace("\", "/")

            ' Retrieve reference to a directory named path.
            Dim blockBlob As CloudBlobDirectory = container.GetDirectoryReference(isPathCreate)

        Catch err As Exception

            Throw err
        End Try
    End Sub

End Class
