Imports System.Runtime.Caching

''' <summary>
''' Cache de objetos de la aplicacion (por ejemplo los Parametros de una sesion, bajo su id).
''' </summary>
Public MustInherit Class ABSCache
    Public MustOverride Function getObject(ByVal sClave As String) As Object
End Class

''' <summary>
''' Da la cache del proceso: la MemoryCache por defecto, que comparten todos los que corren en el.
''' </summary>
Public Class Cache

    Public Function getCache() As ABSCache
        Return New CacheMemoria(MemoryCache.Default)
    End Function

    Private Class CacheMemoria
        Inherits ABSCache

        Private ReadOnly goCache As ObjectCache

        Public Sub New(ByVal oCache As ObjectCache)
            goCache = oCache
        End Sub

        Public Overrides Function getObject(ByVal sClave As String) As Object
            Return goCache.Get(sClave)
        End Function
    End Class

End Class
