' Tracks nested wait-cursor requests in a shared counter, so the default cursor returns only when
' the last outstanding SetWait is matched by SetDefault or a forced reset.
Namespace trig.windows
Public Class TCurrentCursor

	Shared m_WaitCount As Integer = 0

	Public Overloads Shared Sub SetDefault(ByVal force As Boolean)
		If Not force AndAlso m_WaitCount > 1 Then
			m_WaitCount -= 1
		Else
            m_WaitCount = 0
			System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		End If
	End Sub

	Shared Overloads Sub SetDefault()
		SetDefault(False)
	End Sub

	Shared Sub SetWait()
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
		m_WaitCount += 1
	End Sub

End Class
End Namespace
