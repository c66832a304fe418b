<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblEulaDlg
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
        Me.eula = New System.Windows.Forms.RichTextBox
        Me.optAccept = New System.Windows.Forms.RadioButton
        Me.optRefuse = New System.Windows.Forms.RadioButton
        Me.lbprompt = New System.Windows.Forms.Label
        Me.poptions = New System.Windows.Forms.Panel
        Me.ptop = New System.Windows.Forms.Panel
        Me.peula = New System.Windows.Forms.Panel
        Me.poptions.SuspendLayout()
        Me.ptop.SuspendLayout()
        Me.peula.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdb
        '
        Me.cmdb.DblAcceptButtonText = "&Continuer"
        Me.cmdb.DblAcceptButtonVisible = True
        Me.cmdb.DblCancelButtonText = "&Fermer"
        Me.cmdb.DblCancelButtonVisible = True
        Me.cmdb.Location = New System.Drawing.Point(0, 328)
        Me.cmdb.Size = New System.Drawing.Size(432, 40)
        Me.cmdb.TabIndex = 3
        '
        'eula
        '
        Me.eula.Dock = System.Windows.Forms.DockStyle.Fill
        Me.eula.Location = New System.Drawing.Point(8, 8)
        Me.eula.Name = "eula"
        Me.eula.ReadOnly = True
        Me.eula.Size = New System.Drawing.Size(416, 194)
        Me.eula.TabIndex = 0
        Me.eula.Text = ""
        '
        'optAccept
        '
        Me.optAccept.AutoSize = True
        Me.optAccept.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optAccept.Location = New System.Drawing.Point(16, 8)
        Me.optAccept.Name = "optAccept"
        Me.optAccept.Size = New System.Drawing.Size(276, 18)
        Me.optAccept.TabIndex = 1
        Me.optAccept.TabStop = True
        Me.optAccept.Text = "J'accepte les conditions du contrat de licence"
        Me.optAccept.UseVisualStyleBackColor = True
        '
        'optRefuse
        '
        Me.optRefuse.AutoSize = True
        Me.optRefuse.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optRefuse.Location = New System.Drawing.Point(16, 32)
        Me.optRefuse.Name = "optRefuse"
        Me.optRefuse.Size = New System.Drawing.Size(316, 18)
        Me.optRefuse.TabIndex = 2
        Me.optRefuse.TabStop = True
        Me.optRefuse.Text = "Je n'accepte pas les conditions du contrat de licence"
        Me.optRefuse.UseVisualStyleBackColor = True
        '
        'lbprompt
        '
        Me.lbprompt.AutoSize = True
        Me.lbprompt.Location = New System.Drawing.Point(8, 8)
        Me.lbprompt.Name = "lbprompt"
        Me.lbprompt.Size = New System.Drawing.Size(352, 42)
        Me.lbprompt.TabIndex = 4
        Me.lbprompt.Text = "Lisez attentivement le contrat de licence suivant." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Vous devez accepter les conditions de " & _
            "ce contrat pour utiliser Prisarex." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'poptions
        '
        Me.poptions.Controls.Add(Me.optRefuse)
        Me.poptions.Controls.Add(Me.optAccept)
        Me.poptions.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.poptions.Location = New System.Drawing.Point(0, 266)
        Me.poptions.Name = "poptions"
        Me.poptions.Size = New System.Drawing.Size(432, 62)
        Me.poptions.TabIndex = 5
        '
        'ptop
        '
        Me.ptop.Controls.Add(Me.lbprompt)
        Me.ptop.Dock = System.Windows.Forms.DockStyle.Top
        Me.ptop.Location = New System.Drawing.Point(0, 0)
        Me.ptop.Name = "ptop"
        Me.ptop.Size = New System.Drawing.Size(432, 56)
        Me.ptop.TabIndex = 6
        '
        'peula
        '
        Me.peula.Controls.Add(Me.eula)
        Me.peula.Dock = System.Windows.Forms.DockStyle.Fill
        Me.peula.Location = New System.Drawing.Point(0, 56)
        Me.peula.Name = "peula"
        Me.peula.Padding = New System.Windows.Forms.Padding(8)
        Me.peula.Size = New System.Drawing.Size(432, 210)
        Me.peula.TabIndex = 7
        '
        'DblEulaDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.ClientSize = New System.Drawing.Size(432, 368)
        Me.Controls.Add(Me.peula)
        Me.Controls.Add(Me.ptop)
        Me.Controls.Add(Me.poptions)
        Me.DblAcceptButtonText = "&Continuer"
        Me.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "DblEulaDlg"
        Me.Text = "Contrat de licence Prisarex"
        Me.Controls.SetChildIndex(Me.cmdb, 0)
        Me.Controls.SetChildIndex(Me.poptions, 0)
        Me.Controls.SetChildIndex(Me.ptop, 0)
        Me.Controls.SetChildIndex(Me.peula, 0)
        Me.poptions.ResumeLayout(False)
        Me.poptions.PerformLayout()
        Me.ptop.ResumeLayout(False)
        Me.ptop.PerformLayout()
        Me.peula.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents eula As System.Windows.Forms.RichTextBox
    Friend WithEvents optAccept As System.Windows.Forms.RadioButton
    Friend WithEvents optRefuse As System.Windows.Forms.RadioButton
    Friend WithEvents lbprompt As System.Windows.Forms.Label
    Friend WithEvents poptions As System.Windows.Forms.Panel
    Friend WithEvents ptop As System.Windows.Forms.Panel
    Friend WithEvents peula As System.Windows.Forms.Panel
End Class
