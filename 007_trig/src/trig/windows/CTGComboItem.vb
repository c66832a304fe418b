' Pairs display text with any object, so a ComboBox shows the text through ToString while code
' keeps the object. SetCurrent selects the first item whose object equals obj.
Namespace trig.windows
Public Class CTGComboItem
    Public m_text As String
    Public m_obj As Object

    Public Shared Sub SetCurrent(ByVal cb As ComboBox, ByVal obj As Object)
        Dim cgi As CTGComboItem
        For Each cgi In cb.Items
            ' Each item is cast to CTGComboItem and obj.Equals is called on each, so obj must not
            ' be Nothing; with no match the selection is left as it was.
            If obj.Equals(cgi.m_obj) Then
                cb.SelectedItem = cgi
                Return
            End If
        Next
    End Sub

    Public Sub New(ByVal text As String, ByVal obj As Object)
        Me.m_text = text
        Me.m_obj = obj
    End Sub
    Public Overrides Function ToString() As String
        Return m_text
    End Function
End Class
End Namespace
