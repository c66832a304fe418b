' Selection column of the grid: a checkbox column 50 wide, attached with SetGrid(g, False). Any
' change to its type is forced back to Checkbox.
Namespace trig.windows
Friend Class TGridSelectionColumn : Inherits TGridColumn

    Friend Sub New(ByVal g As TGrid)
        MyBase.New()
        Me.Type = TGridColumn.ColumnType.Checkbox
        Me.Width = 50
        Me.SetGrid(g, False)
    End Sub

    Protected Overrides Sub SetColumnType(ByVal value As trig.windows.TGridColumn.ColumnType)
        MyBase.SetColumnType(TGridColumn.ColumnType.Checkbox)
    End Sub

End Class
End Namespace
