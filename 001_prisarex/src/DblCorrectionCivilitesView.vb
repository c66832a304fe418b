''' <summary>
''' Supplies, through overridden read-only properties, the fixed values a correction view needs for
''' the civility field: the field identifier, resource texts for the initial, updated and
''' confirmation messages, a statistics identifier and a settings key. It holds no state, and each
''' property returns a constant.
''' </summary>
Public Class DblCorrectionCivilitesView

    Protected Overrides ReadOnly Property [DblFielId] As DblFieldId
        Get
            Return DblFieldId.CIVILITE
        End Get
    End Property

    Protected Overrides ReadOnly Property [DblInitFieldText] As String
        Get
            Return My.Resources.cor_civ
        End Get
    End Property

    Protected Overrides ReadOnly Property [DblUpdatedFieldText] As String
        Get
            Return My.Resources.cor_civ_init
        End Get
    End Property

    Protected Overrides ReadOnly Property [DblMessageConfirmation] As String
        Get
            Return My.Resources.cor_civ_conf
        End Get
    End Property

    Protected Overrides ReadOnly Property [DblIdStats] As String
        Get
            Return "correct.civilités"
        End Get
    End Property

    Protected Overrides ReadOnly Property [DblSettingsKey] As String
        Get
            Return "cor.civ"
        End Get
    End Property

End Class
