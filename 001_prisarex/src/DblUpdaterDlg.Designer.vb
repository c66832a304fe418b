<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblUpdaterDlg
    Inherits prisarex.ui.DblDialog

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents lbMessage As System.Windows.Forms.Label
    Friend WithEvents lbDownload As System.Windows.Forms.Label

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lbMessage = New System.Windows.Forms.Label()
        Me.lbDownload = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'cmdb
        '
        Me.cmdb.DblAcceptButtonVisible = True
        Me.cmdb.DblCancelButtonVisible = True
        Me.cmdb.Location = New System.Drawing.Point(0, 163)
        Me.cmdb.Size = New System.Drawing.Size(418, 37)
        '
        'lbMessage
        '
        Me.lbMessage.Location = New System.Drawing.Point(8, 16)
        Me.lbMessage.Name = "lbMessage"
        Me.lbMessage.Size = New System.Drawing.Size(400, 56)
        Me.lbMessage.TabIndex = 3
        Me.lbMessage.Text = "---"
        '
        'lbDownload
        '
        Me.lbDownload.Location = New System.Drawing.Point(48, 88)
        Me.lbDownload.Name = "lbDownload"
        Me.lbDownload.Size = New System.Drawing.Size(208, 23)
        Me.lbDownload.TabIndex = 4
        Me.lbDownload.Text = "Téléchargement en cours..."
        Me.lbDownload.Visible = False
        '
        'DblUpdaterDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(418, 200)
        Me.Controls.Add(Me.lbDownload)
        Me.Controls.Add(Me.lbMessage)
        Me.Name = "DblUpdaterDlg"
        Me.Text = "Prisarex - mise à jour"
        Me.Controls.SetChildIndex(Me.lbMessage, 0)
        Me.Controls.SetChildIndex(Me.lbDownload, 0)
        Me.Controls.SetChildIndex(Me.cmdb, 0)
        Me.ResumeLayout(False)

    End Sub

End Class
