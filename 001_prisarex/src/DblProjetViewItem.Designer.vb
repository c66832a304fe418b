<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblProjetViewItem
    Inherits System.Windows.Forms.UserControl

    'UserControl remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pb = New System.Windows.Forms.PictureBox()
        Me.lnkDrop = New System.Windows.Forms.LinkLabel()
        Me.lnkReset = New System.Windows.Forms.LinkLabel()
        Me.fname = New System.Windows.Forms.Label()
        CType(Me.pb, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pb
        '
        Me.pb.Location = New System.Drawing.Point(8, 8)
        Me.pb.Name = "pb"
        Me.pb.Size = New System.Drawing.Size(32, 32)
        Me.pb.TabIndex = 0
        Me.pb.TabStop = False
        '
        'lnkDrop
        '
        Me.lnkDrop.AutoSize = True
        Me.lnkDrop.Location = New System.Drawing.Point(80, 56)
        Me.lnkDrop.Name = "lnkDrop"
        Me.lnkDrop.Size = New System.Drawing.Size(54, 13)
        Me.lnkDrop.TabIndex = 2
        Me.lnkDrop.TabStop = True
        Me.lnkDrop.Text = "Supprimer"
        '
        'lnkReset
        '
        Me.lnkReset.AutoSize = True
        Me.lnkReset.Location = New System.Drawing.Point(8, 56)
        Me.lnkReset.Name = "lnkReset"
        Me.lnkReset.Size = New System.Drawing.Size(60, 13)
        Me.lnkReset.TabIndex = 3
        Me.lnkReset.TabStop = True
        Me.lnkReset.Text = "Réinitialiser"
        '
        'fname
        '
        Me.fname.AutoSize = True
        Me.fname.Location = New System.Drawing.Point(48, 16)
        Me.fname.Name = "fname"
        Me.fname.Size = New System.Drawing.Size(39, 13)
        Me.fname.TabIndex = 4
        Me.fname.Text = "(name)"
        '
        'DblProjetViewItem
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.fname)
        Me.Controls.Add(Me.lnkReset)
        Me.Controls.Add(Me.lnkDrop)
        Me.Controls.Add(Me.pb)
        Me.Name = "DblProjetViewItem"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 6, 6)
        Me.Size = New System.Drawing.Size(143, 75)
        CType(Me.pb, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pb As System.Windows.Forms.PictureBox
    Friend WithEvents lnkDrop As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkReset As System.Windows.Forms.LinkLabel
    Friend WithEvents fname As System.Windows.Forms.Label

End Class
