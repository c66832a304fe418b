''' <summary>
''' The type <see cref="DblViewState"/> is an enumeration that lists possible values for DblView state
''' </summary>
Public Enum DblViewState
    ''' <summary>
    ''' DblViewHost reports Normal whenever no view is open.
    ''' </summary>
    Normal
    Busy
    Modified

    ' Autres noms employés par les vues et les formulaires pour les mêmes états
    Initial = Normal
    Init = Normal
    Unchanged = Normal
    Ready = Normal
    VhsNormal = Normal
    ''' <summary>
    ''' Vue sans commande (trop d'enregistrements) ou revenue en lecture seule après un
    ''' enregistrement ou une annulation : le menu et les autres vues restent accessibles.
    ''' </summary>
    disabled = Normal
    [readonly] = Normal
    Changed = Modified
    Dirty = Modified
    ModifInProgress = Modified
    ''' <summary>
    ''' Un traitement de fond tourne : la fenêtre ne se ferme pas.
    ''' </summary>
    Closing = Busy
End Enum
