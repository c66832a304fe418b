''' <summary>
''' Flag values combine: Tous equals Corrigés Or Initiaux (1 Or 2 = 3).
''' </summary>
<Flags()> _
Public Enum DblFieldsSelection
    Undefined = 0
    Corrigés = 1
    Initiaux = 2
    Tous = 3
End Enum
