<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblRecordEditDlg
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
        Me.pfields = New System.Windows.Forms.Panel
        Me.SuspendLayout()
        '
        'cmdb
        '
        Me.cmdb.DblAcceptButtonVisible = True
        Me.cmdb.DblCancelButtonVisible = True
        Me.cmdb.Location = New System.Drawing.Point(0, 400)
        Me.cmdb.Size = New System.Drawing.Size(540, 40)
        '
        'pfields
        '
        Me.pfields.AutoScroll = True
        Me.pfields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pfields.Location = New System.Drawing.Point(0, 0)
        Me.pfields.Name = "pfields"
        Me.pfields.Size = New System.Drawing.Size(540, 400)
        Me.pfields.TabIndex = 4
        '
        'DblRecordEditDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.ClientSize = New System.Drawing.Size(540, 440)
        Me.Controls.Add(Me.pfields)
        Me.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "DblRecordEditDlg"
        Me.Text = "Modifier l'enregistrement"
        Me.Controls.SetChildIndex(Me.cmdb, 0)
        Me.Controls.SetChildIndex(Me.pfields, 0)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pfields As System.Windows.Forms.Panel

End Class
