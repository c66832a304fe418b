''' <summary>
''' Indéterminé is zero, so a default instance reads as undetermined.
''' </summary>
Public Enum DblDedupRecState
    Indéterminé = 0
    Conservé = 1
    Supprimé = 2
End Enum
