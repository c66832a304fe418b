<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblFileView
    Inherits ui.DblView

    'UserControl overrides dispose to clean up the component list.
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
        Me.fc = New prisarex.DblFileCtl
        Me.SuspendLayout()
        '
        'fc
        '
        Me.fc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fc.Location = New System.Drawing.Point(12, 12)
        Me.fc.Name = "fc"
        Me.fc.Size = New System.Drawing.Size(751, 541)
        Me.fc.TabIndex = 0
        '
        'DblFileView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Controls.Add(Me.fc)
        Me.Name = "DblFileView"
        Me.Size = New System.Drawing.Size(775, 565)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents fc As prisarex.DblFileCtl

End Class
