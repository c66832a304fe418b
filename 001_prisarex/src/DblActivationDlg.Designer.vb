<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblActivationDlg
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
        Me.rtb = New System.Windows.Forms.RichTextBox()
        Me.pcnt = New System.Windows.Forms.Panel()
        Me.pact = New System.Windows.Forms.Panel()
        Me.lbp1 = New System.Windows.Forms.Label()
        Me.key = New System.Windows.Forms.TextBox()
        Me.lbkey = New System.Windows.Forms.Label()
        Me.uid = New System.Windows.Forms.TextBox()
        Me.lbuid = New System.Windows.Forms.Label()
        Me.pcnt.SuspendLayout()
        Me.pact.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdb
        '
        Me.cmdb.DblAcceptButtonVisible = True
        Me.cmdb.Location = New System.Drawing.Point(0, 326)
        Me.cmdb.Size = New System.Drawing.Size(432, 40)
        '
        'rtb
        '
        Me.rtb.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.rtb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rtb.Location = New System.Drawing.Point(18, 18)
        Me.rtb.Name = "rtb"
        Me.rtb.ReadOnly = True
        Me.rtb.Size = New System.Drawing.Size(396, 290)
        Me.rtb.TabIndex = 1
        Me.rtb.Text = ""
        '
        'pcnt
        '
        Me.pcnt.Controls.Add(Me.pact)
        Me.pcnt.Controls.Add(Me.rtb)
        Me.pcnt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pcnt.Location = New System.Drawing.Point(0, 0)
        Me.pcnt.Name = "pcnt"
        Me.pcnt.Padding = New System.Windows.Forms.Padding(18)
        Me.pcnt.Size = New System.Drawing.Size(432, 326)
        Me.pcnt.TabIndex = 2
        '
        'pact
        '
        Me.pact.Controls.Add(Me.lbp1)
        Me.pact.Controls.Add(Me.key)
        Me.pact.Controls.Add(Me.lbkey)
        Me.pact.Controls.Add(Me.uid)
        Me.pact.Controls.Add(Me.lbuid)
        Me.pact.Location = New System.Drawing.Point(16, 16)
        Me.pact.Name = "pact"
        Me.pact.Size = New System.Drawing.Size(400, 192)
        Me.pact.TabIndex = 2
        '
        'lbp1
        '
        Me.lbp1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbp1.Location = New System.Drawing.Point(8, 16)
        Me.lbp1.Name = "lbp1"
        Me.lbp1.Size = New System.Drawing.Size(384, 64)
        Me.lbp1.TabIndex = 4
        Me.lbp1.Text = "Veuillez compléter le formulaire ci-dessous pour activer Prisarex." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Note: l'acti" & _
            "vation nécessite une connexion à Internet pour permettre la validation des inform" & _
            "ations fournies."
        '
        'key
        '
        Me.key.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.key.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.key.Location = New System.Drawing.Point(8, 152)
        Me.key.MaxLength = 19
        Me.key.Name = "key"
        Me.key.Size = New System.Drawing.Size(336, 20)
        Me.key.TabIndex = 3
        '
        'lbkey
        '
        Me.lbkey.AutoSize = True
        Me.lbkey.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbkey.Location = New System.Drawing.Point(8, 136)
        Me.lbkey.Name = "lbkey"
        Me.lbkey.Size = New System.Drawing.Size(82, 14)
        Me.lbkey.TabIndex = 2
        Me.lbkey.Text = "Clé d'activation:"
        '
        'uid
        '
        Me.uid.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.uid.Location = New System.Drawing.Point(8, 104)
        Me.uid.Name = "uid"
        Me.uid.Size = New System.Drawing.Size(336, 20)
        Me.uid.TabIndex = 1
        '
        'lbuid
        '
        Me.lbuid.AutoSize = True
        Me.lbuid.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbuid.Location = New System.Drawing.Point(8, 88)
        Me.lbuid.Name = "lbuid"
        Me.lbuid.Size = New System.Drawing.Size(83, 14)
        Me.lbuid.TabIndex = 0
        Me.lbuid.Text = "Adresse e-mail:"
        '
        'DblActivationDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.ClientSize = New System.Drawing.Size(432, 366)
        Me.Controls.Add(Me.pcnt)
        Me.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "DblActivationDlg"
        Me.Text = "Prisarex"
        Me.Controls.SetChildIndex(Me.cmdb, 0)
        Me.Controls.SetChildIndex(Me.pcnt, 0)
        Me.pcnt.ResumeLayout(False)
        Me.pact.ResumeLayout(False)
        Me.pact.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents rtb As System.Windows.Forms.RichTextBox
    Friend WithEvents pcnt As System.Windows.Forms.Panel
    Friend WithEvents pact As System.Windows.Forms.Panel
    Friend WithEvents lbuid As System.Windows.Forms.Label
    Friend WithEvents uid As System.Windows.Forms.TextBox
    Friend WithEvents key As System.Windows.Forms.TextBox
    Friend WithEvents lbkey As System.Windows.Forms.Label
    Friend WithEvents lbp1 As System.Windows.Forms.Label

End Class
