Namespace trig.windows
Partial Class TTextbox
    Inherits TControl

    Protected WithEvents tb As TBaseTextbox

    'Control overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.tb = New trig.windows.TBaseTextbox
        Me.SuspendLayout()
        '
        'tb
        '
        Me.tb.Location = New System.Drawing.Point(168, 0)
        Me.tb.Name = "tb"
        Me.tb.TabIndex = 0
        Me.tb.Text = ""
        '
        'TTextbox
        '
        Me.Controls.Add(Me.tb)
        Me.Name = "TTextbox"
        Me.Size = New System.Drawing.Size(296, 20)
        Me.ResumeLayout(False)

    End Sub
End Class
End Namespace
