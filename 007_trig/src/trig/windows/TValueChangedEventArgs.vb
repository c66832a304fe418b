' Event data carrying one flag, UserChange, fixed at construction and read-only afterwards.
Namespace trig.windows
Public Class TValueChangedEventArgs
    Inherits EventArgs
    Private m_UserChange As Boolean
    Public Sub New(ByVal userChange As Boolean)
        m_UserChange = userChange
    End Sub

    Public ReadOnly Property UserChange() As Boolean
        Get
            Return m_UserChange
        End Get
    End Property
End Class
End Namespace
