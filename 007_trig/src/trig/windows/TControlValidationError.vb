Option Explicit On
Option Strict On

Namespace trig.windows
''' <summary>
''' Controls that failed the validation of a form (TControl.TValidateControls).
''' </summary>
Public Class TControlValidationError

    Private m_Controls As New System.Collections.Generic.List(Of TControl)

    Public Sub New()
    End Sub

    Public Sub AddControl(ByVal c As TControl)
        m_Controls.Add(c)
    End Sub

    Public ReadOnly Property Controls() As System.Collections.Generic.List(Of TControl)
        Get
            Return m_Controls
        End Get
    End Property

End Class
End Namespace
