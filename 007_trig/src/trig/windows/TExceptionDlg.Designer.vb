Namespace trig.windows
Partial Class TExceptionDlg
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents pIcon As System.Windows.Forms.PictureBox
    Friend WithEvents lbMessage As System.Windows.Forms.Label
    Friend WithEvents btClose As System.Windows.Forms.Button
    Friend WithEvents txtExcp As System.Windows.Forms.TextBox
    Friend WithEvents pex As System.Windows.Forms.Panel
    Friend WithEvents btSupport As System.Windows.Forms.Button
    Friend WithEvents psupport As System.Windows.Forms.Panel
    Friend WithEvents txtsnom As System.Windows.Forms.TextBox
    Friend WithEvents txtscomment As System.Windows.Forms.TextBox
    Friend WithEvents txtscontact As System.Windows.Forms.TextBox
    Friend WithEvents lbscontact As System.Windows.Forms.Label
    Friend WithEvents lbscomment As System.Windows.Forms.Label
    Friend WithEvents lbsnom As System.Windows.Forms.Label
    Friend WithEvents lbsprompt As System.Windows.Forms.Label
    Friend WithEvents btssend As System.Windows.Forms.Button
    Friend WithEvents lbExcp As System.Windows.Forms.Label
    Friend WithEvents btscancel As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TExceptionDlg))
        Me.pIcon = New System.Windows.Forms.PictureBox
        Me.lbMessage = New System.Windows.Forms.Label
        Me.txtExcp = New System.Windows.Forms.TextBox
        Me.lbExcp = New System.Windows.Forms.Label
        Me.btClose = New System.Windows.Forms.Button
        Me.pex = New System.Windows.Forms.Panel
        Me.btSupport = New System.Windows.Forms.Button
        Me.psupport = New System.Windows.Forms.Panel
        Me.btscancel = New System.Windows.Forms.Button
        Me.btssend = New System.Windows.Forms.Button
        Me.txtscomment = New System.Windows.Forms.TextBox
        Me.txtscontact = New System.Windows.Forms.TextBox
        Me.txtsnom = New System.Windows.Forms.TextBox
        Me.lbsprompt = New System.Windows.Forms.Label
        Me.lbsnom = New System.Windows.Forms.Label
        Me.lbscontact = New System.Windows.Forms.Label
        Me.lbscomment = New System.Windows.Forms.Label
        CType(Me.pIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pex.SuspendLayout()
        Me.psupport.SuspendLayout()
        Me.SuspendLayout()
        '
        'pIcon
        '
        Me.pIcon.Location = New System.Drawing.Point(16, 16)
        Me.pIcon.Name = "pIcon"
        Me.pIcon.Size = New System.Drawing.Size(32, 32)
        Me.pIcon.TabIndex = 0
        Me.pIcon.TabStop = False
        '
        'lbMessage
        '
        Me.lbMessage.Location = New System.Drawing.Point(56, 8)
        Me.lbMessage.Name = "lbMessage"
        Me.lbMessage.Size = New System.Drawing.Size(264, 48)
        Me.lbMessage.TabIndex = 1
        Me.lbMessage.Text = "Une erreur inattendue a eu lieu durant le traitement. Veuillez contacter le suppo" & _
            "rt technique."
        '
        'txtExcp
        '
        Me.txtExcp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtExcp.Location = New System.Drawing.Point(8, 80)
        Me.txtExcp.Multiline = True
        Me.txtExcp.Name = "txtExcp"
        Me.txtExcp.ReadOnly = True
        Me.txtExcp.Size = New System.Drawing.Size(360, 128)
        Me.txtExcp.TabIndex = 2
        '
        'lbExcp
        '
        Me.lbExcp.Location = New System.Drawing.Point(8, 64)
        Me.lbExcp.Name = "lbExcp"
        Me.lbExcp.Size = New System.Drawing.Size(100, 16)
        Me.lbExcp.TabIndex = 3
        Me.lbExcp.Text = "Détails:"
        '
        'btClose
        '
        Me.btClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btClose.Location = New System.Drawing.Point(256, 216)
        Me.btClose.Name = "btClose"
        Me.btClose.Size = New System.Drawing.Size(110, 23)
        Me.btClose.TabIndex = 4
        Me.btClose.Text = "&Fermer"
        '
        'pex
        '
        Me.pex.Controls.Add(Me.btSupport)
        Me.pex.Controls.Add(Me.pIcon)
        Me.pex.Controls.Add(Me.btClose)
        Me.pex.Controls.Add(Me.lbMessage)
        Me.pex.Controls.Add(Me.lbExcp)
        Me.pex.Controls.Add(Me.txtExcp)
        Me.pex.Location = New System.Drawing.Point(8, 16)
        Me.pex.Name = "pex"
        Me.pex.Size = New System.Drawing.Size(376, 248)
        Me.pex.TabIndex = 5
        '
        'btSupport
        '
        Me.btSupport.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btSupport.Location = New System.Drawing.Point(8, 216)
        Me.btSupport.Name = "btSupport"
        Me.btSupport.Size = New System.Drawing.Size(184, 24)
        Me.btSupport.TabIndex = 6
        Me.btSupport.Text = "Envoyer au service d'assistance"
        Me.btSupport.UseVisualStyleBackColor = True
        Me.btSupport.Visible = False
        '
        'psupport
        '
        Me.psupport.Controls.Add(Me.btscancel)
        Me.psupport.Controls.Add(Me.btssend)
        Me.psupport.Controls.Add(Me.txtscomment)
        Me.psupport.Controls.Add(Me.txtscontact)
        Me.psupport.Controls.Add(Me.txtsnom)
        Me.psupport.Controls.Add(Me.lbsprompt)
        Me.psupport.Controls.Add(Me.lbsnom)
        Me.psupport.Controls.Add(Me.lbscontact)
        Me.psupport.Controls.Add(Me.lbscomment)
        Me.psupport.Location = New System.Drawing.Point(0, 0)
        Me.psupport.Name = "psupport"
        Me.psupport.Size = New System.Drawing.Size(400, 272)
        Me.psupport.TabIndex = 6
        Me.psupport.Visible = False
        '
        'btscancel
        '
        Me.btscancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btscancel.Location = New System.Drawing.Point(160, 240)
        Me.btscancel.Name = "btscancel"
        Me.btscancel.Size = New System.Drawing.Size(110, 23)
        Me.btscancel.TabIndex = 8
        Me.btscancel.Text = "&Annuler"
        '
        'btssend
        '
        Me.btssend.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btssend.Location = New System.Drawing.Point(280, 240)
        Me.btssend.Name = "btssend"
        Me.btssend.Size = New System.Drawing.Size(110, 23)
        Me.btssend.TabIndex = 7
        Me.btssend.Text = "&Envoyer"
        '
        'txtscomment
        '
        Me.txtscomment.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtscomment.Location = New System.Drawing.Point(8, 152)
        Me.txtscomment.MaxLength = 2000
        Me.txtscomment.Multiline = True
        Me.txtscomment.Name = "txtscomment"
        Me.txtscomment.Size = New System.Drawing.Size(384, 80)
        Me.txtscomment.TabIndex = 2
        '
        'txtscontact
        '
        Me.txtscontact.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtscontact.Location = New System.Drawing.Point(8, 112)
        Me.txtscontact.MaxLength = 200
        Me.txtscontact.Name = "txtscontact"
        Me.txtscontact.Size = New System.Drawing.Size(384, 20)
        Me.txtscontact.TabIndex = 1
        '
        'txtsnom
        '
        Me.txtsnom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtsnom.Location = New System.Drawing.Point(8, 72)
        Me.txtsnom.MaxLength = 200
        Me.txtsnom.Name = "txtsnom"
        Me.txtsnom.Size = New System.Drawing.Size(384, 20)
        Me.txtsnom.TabIndex = 0
        '
        'lbsprompt
        '
        Me.lbsprompt.Location = New System.Drawing.Point(8, 8)
        Me.lbsprompt.Name = "lbsprompt"
        Me.lbsprompt.Size = New System.Drawing.Size(424, 48)
        Me.lbsprompt.TabIndex = 6
        Me.lbsprompt.Text = resources.GetString("lbsprompt.Text")
        '
        'lbsnom
        '
        Me.lbsnom.AutoSize = True
        Me.lbsnom.Location = New System.Drawing.Point(8, 56)
        Me.lbsnom.Name = "lbsnom"
        Me.lbsnom.Size = New System.Drawing.Size(29, 13)
        Me.lbsnom.TabIndex = 5
        Me.lbsnom.Text = "Nom"
        '
        'lbscontact
        '
        Me.lbscontact.AutoSize = True
        Me.lbscontact.Location = New System.Drawing.Point(8, 96)
        Me.lbscontact.Name = "lbscontact"
        Me.lbscontact.Size = New System.Drawing.Size(279, 13)
        Me.lbscontact.TabIndex = 4
        Me.lbscontact.Text = "Contact (numéro de téléphone ou adresse de messagerie)"
        '
        'lbscomment
        '
        Me.lbscomment.AutoSize = True
        Me.lbscomment.Location = New System.Drawing.Point(8, 136)
        Me.lbscomment.Name = "lbscomment"
        Me.lbscomment.Size = New System.Drawing.Size(274, 13)
        Me.lbscomment.TabIndex = 3
        Me.lbscomment.Text = "Description du problème, informations complémentaires..."
        '
        'TExceptionDlg
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(456, 302)
        Me.Controls.Add(Me.pex)
        Me.Controls.Add(Me.psupport)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TExceptionDlg"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Erreur"
        CType(Me.pIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pex.ResumeLayout(False)
        Me.pex.PerformLayout()
        Me.psupport.ResumeLayout(False)
        Me.psupport.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
