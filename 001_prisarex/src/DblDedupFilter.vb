''' <summary>
''' Record filter and sort order for a dedup view. The constructor leaves text and score at their
''' defaults.
''' </summary>
Public Structure DblDedupFilter
    Public rf As DblDedupRecFilter
    Public text As String
    Public score As Integer
    Public so As DblDedupSortOrder

    Public Sub New(ByVal rf As DblDedupRecFilter, ByVal so As DblDedupSortOrder)
        Me.rf = rf
        Me.so = so
    End Sub
End Structure
