<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblFileStatsDedupView
    Inherits prisarex.DblFileStatsCtl

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.st = New prisarex.DblFileStatsCtl
        Me.SuspendLayout()
        '
        'st
        '
        Me.st.Dock = System.Windows.Forms.DockStyle.Fill
        Me.st.Location = New System.Drawing.Point(6, 6)
        Me.st.Name = "st"
        Me.st.Size = New System.Drawing.Size(578, 425)
        Me.st.TabIndex = 0
        '
        'DblFileStatsDedupView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.st)
        Me.Name = "DblFileStatsDedupView"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents st As prisarex.DblFileStatsCtl

End Class
