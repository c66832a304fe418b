''' <summary>
''' Represents icon of specified size and format.
''' </summary>
Public Class DblIcon

End Class
