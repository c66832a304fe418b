' Form that owns one TControlContainerProperties bound to itself and shows it in the designer as
' serialized content under TRIG. Value changes reported through
' ITControlContainer.NotifyControlValueChange go to OnTControlValueChanged, which does nothing
' here, so a derived form reacts to control value changes by overriding that method.
Imports trig
Namespace trig.windows
Public Class TForm
    Implements trig.windows.ITControlContainer

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

    End Sub

    Private m_CC As New TControlContainerProperties(Me)

    <System.ComponentModel.Browsable(True), _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content), _
       System.ComponentModel.Category("TRIG")> _
    Public ReadOnly Property ContainerProperties() As TControlContainerProperties Implements ITControlContainer.ContainerProperties
        Get
            Return m_CC
        End Get
    End Property

    '   OnContainerPropertyChanged
    '   Override this method if changes in the container properties shall be done
    Protected Overridable Sub OnTControlValueChanged(ByVal sender As Object, ByVal e As TValueChangedEventArgs)
    End Sub


    ''' <summary>
    ''' Implements the interface call by forwarding sender and arguments unchanged to the
    ''' overridable hook.
    ''' </summary>
    Friend Overridable Sub NotifyControlValueChange(ByVal sender As Object, ByVal e As trig.windows.TValueChangedEventArgs) Implements trig.windows.ITControlContainer.NotifyControlValueChange
        OnTControlValueChanged(sender, e)
    End Sub

End Class
End Namespace
