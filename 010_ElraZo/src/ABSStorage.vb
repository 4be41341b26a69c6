' Defines an abstract storage base that binds every IStorage member to a MustOverride declaration,
' so it holds no state or logic of its own. Each concrete subclass must supply all behaviour for
' XML, text, streams, files, folders and zip archives. Callers can then work through IStorage
' without knowing which subclass they hold.
Imports System.IO
Imports System.Xml
Public MustInherit Class ABSStorage
    Implements IStorage

    ''' <summary>
    ''' Most members take a path plus a ByRef osURL that the implementation may assign. A value
    ''' written back reaches the caller only when a variable is passed for it, not an expression.
    ''' </summary>
    Public MustOverride Function getXML(ByVal isPath As String, ByRef osURL As String) As XmlDocument Implements IStorage.getXML
    Public MustOverride Function extractFiles(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String) As Boolean Implements IStorage.extractFiles
    Public MustOverride Function existe(ByVal isPath As String, ByRef osURL As String) As Boolean Implements IStorage.existe
    Public MustOverride Function delDirectory(ByVal isPath As String, ByRef osURL As String) As Boolean Implements IStorage.delDirectory
    Public MustOverride Function existeDirectorio(ByVal isPath As String, ByRef osURL As String) As Boolean Implements IStorage.existeDirectorio
    Public MustOverride Function crearZip(ByVal isPathOrigen As String, ByVal isPathDestino As String, ByRef osURL As String) As Boolean Implements IStorage.crearZip
    Public MustOverride Function existeFisico(ByVal isPath As String, ByRef osURL As String) As Boolean Implements IStorage.existeFisico
    ''' <summary>
    ''' These two members take no osURL, so their only output is the return value.
    ''' </summary>
    Public MustOverride Function getFilesFolder(ByVal carpetaPlantilas As String) As String() Implements IStorage.getFilesFolder
    Public MustOverride Function getFileNameWithoutExtension(File As String) As String Implements IStorage.getFileNameWithoutExtension
    ''' <summary>
    ''' PathBase and VirtualURL carry no Implements clause, so they are reachable only through an
    ''' ABSStorage reference, not through IStorage.
    ''' </summary>
    Public MustOverride Property PathBase As String
    Public MustOverride Property VirtualURL As String
    Public MustOverride Sub putXML(xDocumento As XmlDocument, isPath As String, ByRef osURL As String) Implements IStorage.putXML
    Public MustOverride Function getString(isPath As String, ByRef osURL As String) As String Implements IStorage.getString
    Public MustOverride Sub putString(sTexto As String, isPath As String, ByRef osURL As String) Implements IStorage.putString
    ''' <summary>
    ''' getStream and getFileStream share the same signature, and the base sets no difference
    ''' between them; any difference rests wholly on each subclass.
    ''' </summary>
    Public MustOverride Function getStream(isPath As String, ByRef osURL As String) As MemoryStream Implements IStorage.getStream
    Public MustOverride Function getFileStream(isPath As String, ByRef osURL As String) As MemoryStream Implements IStorage.getFileStream
    Public MustOverride Sub putStream(oMStream As MemoryStream, isPath As String, ByRef osURL As String) Implements IStorage.putStream
    Public MustOverride Sub putStreamData(oMStream As MemoryStream, isPath As String, ByRef osURL As String) Implements IStorage.putStreamData
    Public MustOverride Sub moveFile(isPathOrigen As String, isPathDestino As String, ByRef osURL As String) Implements IStorage.moveFile
    ''' <summary>
    ''' moveFolder alone takes an extra string after osURL, and how it is used is left to the
    ''' subclass.
    ''' </summary>
    Public MustOverride Sub moveFolder(isPathOrigen As String, isPathDestino As String, ByRef osURL As String, sNonbre As String) Implements IStorage.moveFolder
    Public MustOverride Sub copyFile(isPathOrigen As String, isPathDestino As String, ByRef osURL As String) Implements IStorage.copyFile
    Public MustOverride Sub DelFile(isPathOrigen As String, ByRef osURL As String) Implements IStorage.DelFile
    Public MustOverride Sub CreateDirectory(isPathCreate As String, ByRef osURL As String) Implements IStorage.CreateDirectory
End Class
