Imports System.IO
Imports ElraZo

''' <summary>
''' StorageLocal as RenveRex's Storage builds it from the pathBase and URLStorage settings: its files
''' and the move of a folder.
''' </summary>
Public Class StorageLocalTests

    Private ReadOnly gsBase As String = Path.Combine(Path.GetTempPath(), "elrazo-" & Guid.NewGuid().ToString("N"))

    <Fact>
    Public Sub PutAndGetString_KeepTheTextAndGiveTheVirtualUrl()
        Directory.CreateDirectory(Path.Combine(gsBase, "docs"))
        Dim oStorage As ABSStorage = New StorageLocal(gsBase, "http://localhost/archivos")
        Dim sURL As String = ""

        oStorage.putString("linea uno", "docs/nota.txt", sURL)
        Assert.Equal("http://localhost/archivos/docs/nota.txt", sURL)
        Assert.True(oStorage.existe("docs/nota.txt", sURL))
        Assert.Equal("linea uno", oStorage.getString("docs/nota.txt", sURL).TrimEnd())
    End Sub

    <Fact>
    Public Sub PathOutsideTheBase_IsRefused()
        Directory.CreateDirectory(gsBase)
        Dim oStorage As ABSStorage = New StorageLocal(gsBase, "http://localhost/archivos")
        Dim sURL As String = ""

        Assert.Throws(Of UnauthorizedAccessException)(Sub() oStorage.putString("x", "../fuera.txt", sURL))
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "fuera.txt")))
    End Sub

    ' Moving a folder that isn't there fails, instead of passing for done.
    <Fact>
    Public Sub LocalMoveFolder_FromAMissingFolderThrows()
        Dim sBase As String = Path.Combine(Path.GetTempPath(), "elrazo-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sBase)
        Dim oStorage As ABSStorage = New StorageLocal(sBase, "http://localhost/archivos")
        Dim sURL As String = ""

        Assert.Throws(Of DirectoryNotFoundException)(Sub() oStorage.moveFolder("noexiste", "destino", sURL, "00001"))
    End Sub

End Class
