Namespace trig.windows
    Partial Class TCheckbox

        Private components As System.ComponentModel.IContainer

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        Friend WithEvents chkb As System.Windows.Forms.CheckBox

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.chkb = New System.Windows.Forms.CheckBox()
            Me.SuspendLayout()
            '
            'chkb
            '
            Me.chkb.Location = New System.Drawing.Point(192, 0)
            Me.chkb.Name = "chkb"
            Me.chkb.Size = New System.Drawing.Size(32, 20)
            Me.chkb.TabIndex = 0
            '
            'TCheckbox
            '
            Me.Controls.Add(Me.chkb)
            Me.Name = "TCheckbox"
            Me.Size = New System.Drawing.Size(216, 20)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
