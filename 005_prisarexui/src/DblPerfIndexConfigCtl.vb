''' <summary>
''' Slider from 0, most efficient, to 4, fastest, starting at 2.
''' </summary>
Public Class DblPerfIndexConfigCtl

    Public Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
    End Sub

    <ComponentModel.Browsable(False)> _
    <ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property DblValue() As Integer
        Get
            Return tb.Value
        End Get
        Set(ByVal Value As Integer)
            ' Out-of-range values are clamped instead of failing on TrackBar.Value: 7 becomes 4
            ' and -1 becomes 0.
            If Value < tb.Minimum Then
                Value = tb.Minimum
            End If
            If Value > tb.Maximum Then
                Value = tb.Maximum
            End If
            tb.Value = Value
        End Set
    End Property
    REM END PROPERTY

End Class
