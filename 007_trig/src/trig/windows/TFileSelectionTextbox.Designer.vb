Namespace trig.windows
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TFileSelectionTextbox
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.prompt = New System.Windows.Forms.Label()
        Me.txt = New System.Windows.Forms.TextBox()
        Me.brb = New System.Windows.Forms.Button()
        Me.lnkopen = New System.Windows.Forms.LinkLabel()
        Me.SuspendLayout()
        '
        'prompt
        '
        Me.prompt.AutoSize = True
        Me.prompt.Location = New System.Drawing.Point(0, 8)
        Me.prompt.Name = "prompt"
        Me.prompt.Size = New System.Drawing.Size(46, 13)
        Me.prompt.TabIndex = 0
        Me.prompt.Text = "(Prompt)"
        '
        'txt
        '
        Me.txt.Location = New System.Drawing.Point(0, 32)
        Me.txt.Name = "txt"
        Me.txt.Size = New System.Drawing.Size(217, 20)
        Me.txt.TabIndex = 1
        '
        'brb
        '
        Me.brb.Location = New System.Drawing.Point(256, 32)
        Me.brb.Name = "brb"
        Me.brb.Size = New System.Drawing.Size(75, 23)
        Me.brb.TabIndex = 2
        Me.brb.Text = "Parcourir"
        Me.brb.UseVisualStyleBackColor = True
        '
        'lnkopen
        '
        Me.lnkopen.AutoSize = True
        Me.lnkopen.Location = New System.Drawing.Point(368, 40)
        Me.lnkopen.Name = "lnkopen"
        Me.lnkopen.Size = New System.Drawing.Size(35, 13)
        Me.lnkopen.TabIndex = 3
        Me.lnkopen.TabStop = True
        Me.lnkopen.Text = "Ouvrir"
        Me.lnkopen.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lnkopen.Visible = False
        '
        'TFileSelectionTextbox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lnkopen)
        Me.Controls.Add(Me.txt)
        Me.Controls.Add(Me.prompt)
        Me.Controls.Add(Me.brb)
        Me.Name = "DblFileSelectionTextbox"
        Me.Size = New System.Drawing.Size(539, 63)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents prompt As System.Windows.Forms.Label
    Friend WithEvents txt As System.Windows.Forms.TextBox
    Friend WithEvents brb As System.Windows.Forms.Button
    Friend WithEvents lnkopen As System.Windows.Forms.LinkLabel

End Class
End Namespace
