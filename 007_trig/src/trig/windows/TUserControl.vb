' A UserControl that serves as an ITControlContainer. It owns a single TControlContainerProperties
' built with itself and exposes it for designer content serialization. It routes
' NotifyControlValueChange into OnTControlValueChanged, which does nothing unless overridden.
Namespace trig.windows
Partial Public Class TUserControl
    Inherits System.Windows.Forms.UserControl
    Implements ITControlContainer

    Private m_CC As TControlContainerProperties = New TControlContainerProperties(Me)

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    <ComponentModel.Browsable(True), ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Content)> _
    <ComponentModel.Category("TRIG")> ReadOnly Property ContainerProperties() As TControlContainerProperties Implements ITControlContainer.ContainerProperties
        Get
            Return m_CC
        End Get
    End Property

    Protected Overridable Sub OnTControlValueChanged(ByVal sender As Object, ByVal e As TValueChangedEventArgs)

    End Sub

    Friend Overridable Sub NotifyControlValueChange(ByVal sender As Object, ByVal e As TValueChangedEventArgs) Implements ITControlContainer.NotifyControlValueChange
        OnTControlValueChanged(sender, e)
    End Sub

End Class
End Namespace
