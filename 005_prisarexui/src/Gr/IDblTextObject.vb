' Contract for a text item with read-only text, a settable font and a link to its containing text
' container.
Imports System.Drawing
Imports prisarex.base.prisarex.base.Geometry
Imports trig.windows



Namespace Gr

    Public Interface IDblTextObject
        Property Container() As AbstractDblTextContainer
        ReadOnly Property Text() As String
        Property Font() As Font
    End Interface

End Namespace
