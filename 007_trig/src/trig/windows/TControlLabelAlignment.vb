' Label alignment choices; each member except Default has the value of the same-named
' ContentAlignment member, so the two convert by cast, and Default takes 0.
Namespace trig.windows
Public Enum TControlLabelAlignment
    [Default]
    TopLeft = ContentAlignment.TopLeft
    TopCenter = ContentAlignment.TopCenter
    TopRight = ContentAlignment.TopRight
    MiddleLeft = ContentAlignment.MiddleLeft
    MiddleCenter = ContentAlignment.MiddleCenter
    MiddleRight = ContentAlignment.MiddleRight
    BottomLeft = ContentAlignment.BottomLeft
    BottomCenter = ContentAlignment.BottomCenter
    BottomRight = ContentAlignment.BottomRight
End Enum
End Namespace
