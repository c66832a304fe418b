''' <summary>
''' Barre de commandes des vues qui modifient des données : "Appliquer les modifications" et
''' "Annuler", tous deux visibles.
''' </summary>
<System.ComponentModel.ToolboxItem(True)> _
Public Class DblApplyCancelCtl
    Inherits DblCommandsCtl

    Protected Overrides ReadOnly Property DblDefaultAcceptText() As String
        Get
            Return My.Resources.cmdApplyChanges
        End Get
    End Property

    Protected Overrides ReadOnly Property DblDefaultCancelVisible() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
