<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblTrackbar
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
        Me.lb = New System.Windows.Forms.Label
        Me.tb = New System.Windows.Forms.TrackBar
        CType(Me.tb, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lb
        '
        Me.lb.AutoSize = True
        Me.lb.Dock = System.Windows.Forms.DockStyle.Right
        Me.lb.Location = New System.Drawing.Point(479, 0)
        Me.lb.Name = "lb"
        Me.lb.Padding = New System.Windows.Forms.Padding(6, 6, 0, 0)
        Me.lb.Size = New System.Drawing.Size(19, 19)
        Me.lb.TabIndex = 5
        Me.lb.Text = "--"
        '
        'tb
        '
        Me.tb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb.Location = New System.Drawing.Point(0, 0)
        Me.tb.Maximum = 100
        Me.tb.Minimum = 1
        Me.tb.Name = "tb"
        Me.tb.Size = New System.Drawing.Size(479, 50)
        Me.tb.TabIndex = 4
        Me.tb.TickFrequency = 5
        Me.tb.Value = 1
        '
        'DblTrackbar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tb)
        Me.Controls.Add(Me.lb)
        Me.Name = "DblTrackbar"
        Me.Size = New System.Drawing.Size(498, 50)
        CType(Me.tb, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lb As System.Windows.Forms.Label
    Friend WithEvents tb As System.Windows.Forms.TrackBar

End Class
