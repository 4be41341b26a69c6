Imports ElraZo
Imports System.Configuration

Public Class Storage
    ''' <summary>
    ''' TipoEjecucion "1" selects StorageLocal. Any other value selects StorageCloud, and a missing
    ''' key throws from ToString. Both use the pathBase and URLStorage settings.
    ''' </summary>
    Public Function getStorage() As ABSStorage
        Dim loStorage As ABSStorage
        If ConfigurationManager.AppSettings("TipoEjecucion").ToString() = "1" Then
            loStorage = New StorageLocal(ConfigurationManager.AppSettings("pathBase").ToString(), ConfigurationManager.AppSettings("URLStorage").ToString())
        Else
            loStorage = New StorageCloud(ConfigurationManager.AppSettings("pathBase").ToString(), ConfigurationManager.AppSettings("URLStorage").ToString())
        End If
        Return loStorage
    End Function
    ''' <summary>
    ''' Makes the same local or cloud choice, but with a root path and URL given by the caller, as
    ''' insertUpdateArchivoLocal does for images.
    ''' </summary>
    Public Function getStorage(ByVal isPath As String, ByVal isUrl As String) As ABSStorage
        Dim loStorage As ABSStorage
        If ConfigurationManager.AppSettings("TipoEjecucion").ToString() = "1" Then
            loStorage = New StorageLocal(isPath, isUrl)
        Else
            loStorage = New StorageCloud(isPath, isUrl)
        End If
        Return loStorage
    End Function
End Class
