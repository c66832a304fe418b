Namespace trig.windows
''' <summary>
''' Shared helpers for plain DataGridView controls.
''' </summary>
Public Class TDataGridViewHelper

    ''' <summary>
    ''' Puts the selected cells on the clipboard, in the format chosen by the grid's
    ''' ClipboardCopyMode. Nothing is copied when nothing is selected.
    ''' </summary>
    Public Shared Sub CopySelectionToClipboard(ByVal dgv As DataGridView)
        Dim d As DataObject = dgv.GetClipboardContent()
        If d IsNot Nothing Then
            Clipboard.SetDataObject(d)
        End If
    End Sub

End Class
End Namespace
