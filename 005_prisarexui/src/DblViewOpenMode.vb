''' <summary>
''' Specify the mode of operation of a view
''' </summary>
Public Enum DblViewOpenMode
    Undefined ' Undefined
    SingleClick ' User selection. Each view close when passing an other view - otherwise the view close after a single click on a linked view
    DoubleClick ' User selection. The view will be open due to a double click on a linked view
    MainMenu ' User selection. The view will be open by a main menu command
    ''' <summary>
    ''' DblViewHost uses Application when it reopens a view by itself after a project change.
    ''' </summary>
    Application ' Application manager. For instance, back to search view at the end of a process
End Enum
