Namespace trig.windows
''' <summary>
''' Container (TForm, TPanel, TUserControl) of value-bound controls: it gives its property set to
''' the cascade and receives the value changes of the TControls it hosts.
''' </summary>
Public Interface ITControlContainer
    ReadOnly Property ContainerProperties() As TControlContainerProperties
    Sub NotifyControlValueChange(ByVal sender As Object, ByVal e As TValueChangedEventArgs)
End Interface
End Namespace
