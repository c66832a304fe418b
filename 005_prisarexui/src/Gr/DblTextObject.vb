' Text alignment and antialiasing enumerations, plus a text object that keeps an ordered list of
' DblTextBlock items added one at a time.
Namespace Gr

    Public Enum DblTextAntialiasing
        [Default]
        Enabled
        Disbld
        Aliased
        AA0
        AA1
        AA2
        AA3
    End Enum

    Public Enum DblTextObjectAlignment
        TopLeft
        TopCenter
        TopRight
        MiddleLeft
        MiddleCenter
        MiddleRight
        BottomLeft
        BottomCenter
        BottomRight
    End Enum

    Public Class DblTextObject
        Inherits AbstractDblTextContainer

        Private m_TextBlocks As List(Of DblTextBlock)
        Private m_unspacedString As String
        Private m_unspacedIndexes As Dictionary(Of Integer, Integer)

        Public Sub New()
            MyBase.New()

        End Sub


        Public Sub AddTextBlock(ByVal tb As DblTextBlock)
            ' The list is created on the first add, so an object without blocks holds Nothing;
            ' blocks keep the order in which they were added.
            If m_TextBlocks Is Nothing Then m_TextBlocks = New List(Of DblTextBlock)

            m_TextBlocks.Add(tb)
        End Sub

    End Class

End Namespace
