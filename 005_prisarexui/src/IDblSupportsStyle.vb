''' <summary>
''' Lets an implementing type get and set its theme style.
''' </summary>
Public Interface IDblSupportsStyle

    Property Style As DblTheme.Style

End Interface
