Namespace Gr

    ''' <summary>
    ''' Bloc de texte d'un <see cref="DblTextObject"/> (voir AddTextBlock).
    ''' </summary>
    Public Class DblTextBlock
    End Class

End Namespace
