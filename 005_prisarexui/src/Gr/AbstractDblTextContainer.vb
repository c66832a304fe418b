Namespace Gr

    ''' <summary>
    ''' Base des objets texte (<see cref="DblTextObject"/>) et conteneur d'un <see cref="IDblTextObject"/>.
    ''' </summary>
    Public MustInherit Class AbstractDblTextContainer
    End Class

End Namespace
