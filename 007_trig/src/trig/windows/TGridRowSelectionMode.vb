' How grid rows can be selected, including through checkboxes.
Namespace trig.windows
Public Enum TGridRowSelectionMode
    NotSelectable
    [Single]
    Multiple
    Checkboxes
End Enum
End Namespace
