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
End Enum
