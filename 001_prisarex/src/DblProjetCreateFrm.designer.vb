<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblProjetCreateFrm
    Inherits ui.DblDialog

    'Form overrides dispose to clean up the component list.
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
        Me.cc = New DblProjetCreateCtl
        Me.SuspendLayout()
        '
        'cmdb
        '
        Me.cmdb.DblAcceptButtonText = "&Créer"
        Me.cmdb.DblAcceptButtonVisible = True
        Me.cmdb.DblCancelButtonVisible = True
        Me.cmdb.Location = New System.Drawing.Point(0, 188)
        Me.cmdb.Size = New System.Drawing.Size(562, 40)
        Me.cmdb.TabIndex = 1
        '
        'cc
        '
        Me.cc.AutoSize = True
        Me.cc.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.cc.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.cc.ForeColor = System.Drawing.Color.Black
        Me.cc.Location = New System.Drawing.Point(8, 8)
        Me.cc.Name = "cc"
        Me.cc.Padding = New System.Windows.Forms.Padding(0, 0, 0, 52)
        Me.cc.Size = New System.Drawing.Size(546, 172)
        Me.cc.TabIndex = 0
        '
        'DblProjetCreateFrm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.ClientSize = New System.Drawing.Size(562, 228)
        Me.Controls.Add(Me.cc)
        Me.DblAcceptButtonText = "&Créer"
        Me.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "DblProjetCreateFrm"
        Me.Text = "Nouveau Projet"
        Me.Controls.SetChildIndex(Me.cc, 0)
        Me.Controls.SetChildIndex(Me.cmdb, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cc As prisarex.DblProjetCreateCtl

End Class
