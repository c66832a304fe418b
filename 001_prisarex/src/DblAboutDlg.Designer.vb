<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblAboutDlg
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

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tcAbout = New System.Windows.Forms.TabControl
        Me.tpgAbout = New System.Windows.Forms.TabPage
        Me.about = New System.Windows.Forms.RichTextBox
        Me.tpgEula = New System.Windows.Forms.TabPage
        Me.eula = New System.Windows.Forms.RichTextBox
        Me.tcAbout.SuspendLayout()
        Me.tpgAbout.SuspendLayout()
        Me.tpgEula.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdb
        '
        Me.cmdb.DblAcceptButtonVisible = True
        Me.cmdb.Location = New System.Drawing.Point(0, 304)
        Me.cmdb.Size = New System.Drawing.Size(448, 37)
        '
        'tcAbout
        '
        Me.tcAbout.Controls.Add(Me.tpgAbout)
        Me.tcAbout.Controls.Add(Me.tpgEula)
        Me.tcAbout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcAbout.Location = New System.Drawing.Point(0, 0)
        Me.tcAbout.Name = "tcAbout"
        Me.tcAbout.SelectedIndex = 0
        Me.tcAbout.Size = New System.Drawing.Size(448, 304)
        Me.tcAbout.TabIndex = 1
        '
        'tpgAbout
        '
        Me.tpgAbout.Controls.Add(Me.about)
        Me.tpgAbout.Location = New System.Drawing.Point(4, 22)
        Me.tpgAbout.Name = "tpgAbout"
        Me.tpgAbout.Padding = New System.Windows.Forms.Padding(6)
        Me.tpgAbout.Size = New System.Drawing.Size(440, 278)
        Me.tpgAbout.TabIndex = 0
        Me.tpgAbout.Text = "À propos"
        Me.tpgAbout.UseVisualStyleBackColor = True
        '
        'about
        '
        Me.about.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.about.Dock = System.Windows.Forms.DockStyle.Fill
        Me.about.Location = New System.Drawing.Point(6, 6)
        Me.about.Name = "about"
        Me.about.ReadOnly = True
        Me.about.Size = New System.Drawing.Size(428, 266)
        Me.about.TabIndex = 2
        Me.about.Text = ""
        '
        'tpgEula
        '
        Me.tpgEula.Controls.Add(Me.eula)
        Me.tpgEula.Location = New System.Drawing.Point(4, 22)
        Me.tpgEula.Name = "tpgEula"
        Me.tpgEula.Padding = New System.Windows.Forms.Padding(6)
        Me.tpgEula.Size = New System.Drawing.Size(440, 278)
        Me.tpgEula.TabIndex = 1
        Me.tpgEula.Text = "Licence d'utilisation"
        Me.tpgEula.UseVisualStyleBackColor = True
        '
        'eula
        '
        Me.eula.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.eula.Dock = System.Windows.Forms.DockStyle.Fill
        Me.eula.Location = New System.Drawing.Point(6, 6)
        Me.eula.Name = "eula"
        Me.eula.ReadOnly = True
        Me.eula.Size = New System.Drawing.Size(428, 266)
        Me.eula.TabIndex = 3
        Me.eula.Text = ""
        '
        'DblAboutDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.ClientSize = New System.Drawing.Size(448, 341)
        Me.Controls.Add(Me.tcAbout)
        Me.Name = "DblAboutDlg"
        Me.Text = "Prisarex"
        Me.Controls.SetChildIndex(Me.cmdb, 0)
        Me.Controls.SetChildIndex(Me.tcAbout, 0)
        Me.tcAbout.ResumeLayout(False)
        Me.tpgAbout.ResumeLayout(False)
        Me.tpgEula.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tcAbout As System.Windows.Forms.TabControl
    Friend WithEvents tpgAbout As System.Windows.Forms.TabPage
    Friend WithEvents tpgEula As System.Windows.Forms.TabPage
    Friend WithEvents about As System.Windows.Forms.RichTextBox
    Friend WithEvents eula As System.Windows.Forms.RichTextBox
End Class
