''' <summary>
''' Constants shared by the batch jobs. TraceLevel gives the level of a we7Trace line (0 error,
''' 1 information); Util marks the progress lines of the migration and adjustment runs.
''' </summary>
Public Class KTSConstantes
    Public Enum TraceLevel
        Util = 1
    End Enum
End Class
