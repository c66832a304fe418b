''' <summary>
''' Indéterminé is zero, so a default instance reads as undetermined. The value is stored in the
''' rstate columns, where 2 means deleted and 0 undetermined. The in-file feature (Dedou) uses
''' the French names and the reference-file feature (Dedup) the English ones; each name stands
''' for the value it shares, so both read back what they write.
''' </summary>
Public Enum DblDedupRecState
    Indéterminé = 0
    Conservé = 1
    Supprimé = 2

    ' undetermined: not yet decided, or below the automatic threshold
    Undefined = Indéterminé
    Aucun = Indéterminé
    Pending = Indéterminé
    NonPointe = Indéterminé

    ' kept: the record stays in the file (the grid's checkbox shows Retenu)
    Valid = Conservé
    Retained = Conservé
    Retenu = Conservé
    Keep = Conservé
    Reference = Conservé

    ' deleted: a duplicate, left out of the deduplicated file
    Deleted = Supprimé
    Delete = Supprimé
    Detruit = Supprimé
    Pointe = Supprimé
    awaiting_validation = Supprimé

    ' the other candidates of a record matched for sure: neither kept nor deleted
    potential_duplicate = 3
End Enum
