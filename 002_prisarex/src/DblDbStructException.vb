''' <summary>
''' Carries the names of missing structure items, without a message.
''' </summary>
Public Class DblDbStructException
    Inherits Exception
    Public ReadOnly DblMissingItems As List(Of String)

    Public Sub New(ByVal missingItems As List(Of String))
        DblMissingItems = missingItems
    End Sub
End Class
