' Panel that owns a TControlContainerProperties bound to itself and forwards
' NotifyControlValueChange to OnTControlValueChanged. That method is empty here, so derived panels
' override it to react to value changes of their controls, as in TForm.
Imports trig
Namespace trig.windows
Public Class TPanel
    Inherits System.Windows.Forms.Panel
    Implements trig.windows.ITControlContainer

    Private m_CC As New TControlContainerProperties(Me)

    Public ReadOnly Property ContainerProperties() As TControlContainerProperties Implements ITControlContainer.ContainerProperties
        Get
            Return m_CC
        End Get
    End Property

    '   Override this method if changes in the container properties shall be done
    Protected Overridable Sub OnTControlValueChanged(ByVal sender As Object, ByVal e As TValueChangedEventArgs)
    End Sub

    Friend Overridable Sub NotifyControlValueChange(ByVal sender As Object, ByVal e As trig.windows.TValueChangedEventArgs) Implements trig.windows.ITControlContainer.NotifyControlValueChange
        OnTControlValueChanged(sender, e)
    End Sub

End Class
End Namespace
