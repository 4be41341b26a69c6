Option Explicit On
Option Strict Off

Imports System.Xml

''' <summary>
''' Declares the storage operations used to read, write, move, copy, zip and delete files and
''' folders, all addressed by path strings. Most members also carry a ByRef osURL through which an
''' implementation can hand back an address for the item it touched.
''' </summary>
Public Interface IStorage

    Function getXML(ByVal isPath As String, ByRef osURL As String) As XmlDocument

    Sub putXML(ByVal xDocumento As XmlDocument, ByVal isPath As String, ByRef osURL As String)

    ''' <summary>
    ''' Reports success as a Boolean. The osURL parameter is available for the implementer to return
    ''' an address.
    ''' </summary>
    Function extractFiles(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String) As Boolean

    Function existe(ByVal isPath As String, ByRef osURL As String) As Boolean

    Function existeDirectorio(ByVal isPath As String, ByRef osURL As String) As Boolean

    Function crearZip(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String) As Boolean

    Function delDirectory(ByVal isPath As String, ByRef osURL As String) As Boolean

    Function existeFisico(ByVal isPath As String, ByRef osURL As String) As Boolean

    Function getString(ByVal isPath As String, ByRef osURL As String) As String

    ''' <summary>
    ''' Returns file names as a string array. Unlike most members, it takes no osURL parameter.
    ''' </summary>
    Function getFilesFolder(ByVal carpetaPlantilas As String) As String()

    Function getFileNameWithoutExtension(ByVal File As String) As String

    Sub putString(ByVal sTexto As String, ByVal isPath As String, ByRef osURL As String)

    Function getStream(ByVal isPath As String, ByRef osURL As String) As IO.MemoryStream

    Sub putStream(ByVal oMStream As IO.MemoryStream, ByVal isPath As String, ByRef osURL As String)

    Function getFileStream(ByVal isPath As String, ByRef osURL As String) As IO.MemoryStream

    Sub putStreamData(ByVal oMStream As IO.MemoryStream, ByVal isPath As String, ByRef osURL As String)

    Sub moveFile(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String)

    ''' <summary>
    ''' Takes a source folder, a destination folder and an extra sNombre string, besides the usual
    ''' osURL.
    ''' </summary>
    Sub moveFolder(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String, ByVal sNombre As String)

    Sub copyFile(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String)

    Sub DelFile(ByVal isPathOrigen As String, ByRef osURL As String)

    Sub CreateDirectory(ByVal isPathCreate As String, ByRef osURL As String)


End Interface
