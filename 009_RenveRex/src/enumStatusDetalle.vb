''' <summary>
''' State of a project detail line (StatusDetalle of the Proy*Detalle rows): a batch applies the
''' lines that are pending, failed or marked for a retry, and skips those already done.
''' </summary>
Public Enum enumStatusDetalle
    Pendiente = 0
    Ok_Ejecucion = 1
    NoOk_Ejecucion = 2
    Reintento = 3
End Enum
