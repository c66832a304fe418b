Namespace trig.windows
'messages Windows utilisés par les contrôles
Friend Enum WinMessages As Integer
    WM_KEYDOWN = &H100
    WM_KEYUP = &H101
End Enum
End Namespace
