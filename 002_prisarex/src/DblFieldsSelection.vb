''' <summary>
''' Flag values combine: Tous equals Corrigés Or Initiaux (1 Or 2 = 3). Corrigés selects the
''' columns holding the current values (the source columns), Initiaux their initial-value twins.
''' </summary>
<Flags()> _
Public Enum DblFieldsSelection
    Undefined = 0
    Corrigés = 1
    Initiaux = 2
    Tous = 3

    Source = Corrigés
    withC = Corrigés
    Initial = Initiaux
    withInit = Initiaux
    All = Tous
End Enum
