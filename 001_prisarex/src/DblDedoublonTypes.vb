Option Strict On
Option Explicit On
Imports Microsoft.VisualBasic
Imports System

''' <summary>
''' Filtre des enregistrements
''' </summary>
<Flags()> _
Public Enum DblDedupRecFilter
    Undefined = 0
    AvecDbl = 1
    SansDbl = 2
    Conservé = 4
    Supprimé = 8
    FichierDdbl = 32
    FichierDoublons = 64
    ''' <summary>
    ''' Enregistrements pointés
    ''' </summary>
    Pointés = AvecDbl Or SansDbl Or Supprimé
    ''' <summary>
    ''' Enregistrements trouvés
    ''' </summary>
    Trouvés = AvecDbl Or Conservé Or Supprimé
    Tout = Pointés Or Trouvés
End Enum

''' <summary>
''' Type de changement enregistré
''' </summary>
Public Enum DblDedouChangeType

    Undefined

    ''' <summary>
    ''' Retirer un enregistrement du groupe - i.e. rendre unique un
    ''' enregistrement qui fait partie d'un groupe de doublons
    ''' </summary>
    RemoveFromGroup

    ''' <summary>
    ''' Définir un enregistrement du groupe comme la référence
    ''' </summary>
    SetReference

    ''' <summary>
    ''' Marquer un enregistrement qui devient lui-même une nouvelle référence
    ''' </summary>
    GroupAsNew

    ''' <summary>
    ''' Marquer un enregistrement pour le lier à un groupe existant
    ''' </summary>
    GroupAsExisting

    ''' <summary>
    ''' Changer l'état d'un item lorsqu'il n'affecte pas les doublons
    ''' </summary>
    ChangeState

    ''' <summary>
    ''' Mise à jour groupée
    ''' </summary>
    BatchUpdate

End Enum

''' <summary>
''' Manière de trier les enregistrements
''' </summary>
Public Enum DblDedupSortOrder
    Undefined

    Name

    MaxScore

    Matches
End Enum

''' <summary>
''' Options de correction de la casse
''' </summary>
Public Enum DblCorrectionOptionsCasse
    Inchangée

    Majuscules

    MajLettre1
End Enum
