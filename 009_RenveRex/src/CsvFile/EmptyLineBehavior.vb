' Four empty-line handling choices, numbered from zero in declared order.
Namespace CsvFile
    Public Enum EmptyLineBehavior
        NoColumns
        EmptyColumn
        Ignore
        EndOfFile
    End Enum
End Namespace
