' Raises KeyDown and KeyUp for Enter and Tab while the message is preprocessed, before default
' handling can consume these keys as dialog keys. Returns True when a handler marks the key
' handled. skipKeyEvent then suppresses a second raise if the same message still reaches OnKeyDown
' or OnKeyUp. The flag is cleared when the base preprocessing consumes the message.
Imports System.Windows.Forms

Namespace trig.windows
Public Class TBaseTextbox
    Inherits TextBox

    Const WM_KEYDOWN As Integer = &H100
    Const WM_KEYUP As Integer = &H101

    ' Set when Enter or Tab was already raised here and the message will still be dispatched.
    Private skipKeyEvent As Boolean

    ' Pass enter and tab to owner
    Public Overloads Overrides Function PreProcessMessage(ByRef msg As Message) As Boolean
        Dim kea As KeyEventArgs

        If (msg.Msg = WM_KEYDOWN Or msg.Msg = WM_KEYUP) Then
            skipKeyEvent = False
            ' Only the low 16 bits of WParam are taken as the key code.
            kea = New KeyEventArgs(CType(msg.WParam.ToInt32() And &HFFFF, Keys))
            If kea.KeyCode = Keys.Enter Or kea.KeyCode = Keys.Tab Then
                If (msg.Msg = WM_KEYDOWN) Then
                    MyBase.OnKeyDown(kea)
                ElseIf (msg.Msg = WM_KEYUP) Then
                    MyBase.OnKeyUp(kea)
                End If
                If kea.Handled Then
                    Return True
                End If
                skipKeyEvent = True
            End If
        End If
        Dim processed As Boolean = MyBase.PreProcessMessage(msg)
        If processed Then
            skipKeyEvent = False
        End If
        Return processed
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If skipKeyEvent Then
            skipKeyEvent = False
            Return
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        If skipKeyEvent Then
            skipKeyEvent = False
            Return
        End If
        MyBase.OnKeyUp(e)
    End Sub
End Class
End Namespace
