<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblProjetConfigDlg
    Inherits ui.DblDialog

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
        Me.cv = New DblProjetConfigView
        Me.SuspendLayout()
        '
        'cmdb
        '
        Me.cmdb.DblAcceptButtonVisible = True
        Me.cmdb.DblCancelButtonVisible = True
        Me.cmdb.Location = New System.Drawing.Point(0, 400)
        Me.cmdb.Size = New System.Drawing.Size(634, 40)
        '
        'cv
        '
        Me.cv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cv.Location = New System.Drawing.Point(0, 0)
        Me.cv.Name = "cv"
        Me.cv.Size = New System.Drawing.Size(634, 400)
        Me.cv.TabIndex = 4
        '
        'DblProjetConfigDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.ClientSize = New System.Drawing.Size(634, 440)
        Me.Controls.Add(Me.cv)
        Me.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "DblProjetConfigDlg"
        Me.Text = "Options du projet"
        Me.Controls.SetChildIndex(Me.cmdb, 0)
        Me.Controls.SetChildIndex(Me.cv, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cv As prisarex.DblProjetConfigView
End Class
