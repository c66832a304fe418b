Namespace trig.windows
Public Enum TControlLabelLayout
    ''' <summary>
    ''' Value 0. TWindowsContext falls back to Left, not Default, when the setting is missing.
    ''' </summary>
    [Default]
    Hidden ' Display control without label
    Left ' Label on the left, same center line with control
    Top ' Label top the of control
    Right ' Label on the right, same center line with control
    Bottom ' Label bottom the of control
End Enum
End Namespace
