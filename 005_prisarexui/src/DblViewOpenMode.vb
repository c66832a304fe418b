''' <summary>
''' Specify the mode of operation of a view
''' </summary>
Public Enum DblViewOpenMode
    Undefined ' Undefined
    SingleClick ' User selection. Each view close when passing an other view - otherwise the view close after a single click on a linked view
    DoubleClick ' User selection. The view will be open due to a double click on a linked view
    MainMenu ' User selection. The view will be open by a main menu command
    ''' <summary>
    ''' DblViewHost uses Application when it reopens a view by itself after a project change.
    ''' </summary>
    Application ' Application manager. For instance, back to search view at the end of a process
    Replace ' Vue rouverte au démarrage à la place de la vue courante
    Append ' Vue ouverte par une commande de la fenêtre principale
    AddNew ' Vue ouverte à la fin d'un traitement, pour ses résultats
    AfterSave ' Vue ouverte après l'enregistrement de données
    ExclusiveSoleView ' Vue ouverte depuis la vue du projet
    FermerVuesDuFichier ' Vue ouverte à la place des autres vues du fichier
    FirstTimeOpen ' Première ouverture : la vue demande tout de suite ce qu'elle traite
    Refresh ' Réouverture pour actualiser : la vue redemande ce qu'elle traite
    NewPersit ' Contrôle initialisé hors d'un hôte de vues

    VrcClicked = SingleClick
    VrcDblClicked = DoubleClick
End Enum
