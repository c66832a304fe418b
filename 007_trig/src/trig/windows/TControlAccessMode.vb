Namespace trig.windows
Public Enum TControlAccessMode
    ''' <summary>
    ''' Value 0, so an unset field reads as Default.
    ''' </summary>
    [Default]
    ReadWrite ' Read and write
    ReadOnlyValue ' Read only, looks like Textbox
    ReadOnlyControl ' Read only, looks disabled
End Enum
End Namespace
