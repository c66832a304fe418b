<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblProjectSqlLogin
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
        Me.lbcnx = New System.Windows.Forms.Label
        Me.txtUser = New trig.windows.TTextbox
        Me.txtPassword = New trig.windows.TTextbox
        Me.SuspendLayout()
        '
        'cmdb
        '
        Me.cmdb.DblAcceptButtonVisible = True
        Me.cmdb.DblCancelButtonVisible = True
        Me.cmdb.Location = New System.Drawing.Point(0, 112)
        Me.cmdb.Size = New System.Drawing.Size(400, 40)
        '
        'lbcnx
        '
        Me.lbcnx.AutoSize = True
        Me.lbcnx.Location = New System.Drawing.Point(8, 12)
        Me.lbcnx.Name = "lbcnx"
        Me.lbcnx.Size = New System.Drawing.Size(0, 14)
        Me.lbcnx.TabIndex = 0
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(8, 40)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(368, 23)
        Me.txtUser.TabIndex = 1
        Me.txtUser.TButtonIconResourceName = Nothing
        Me.txtUser.TLabelSize = 120
        Me.txtUser.TLabelText = "Utilisateur"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(8, 72)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(368, 23)
        Me.txtPassword.TabIndex = 2
        Me.txtPassword.TButtonIconResourceName = Nothing
        Me.txtPassword.TLabelSize = 120
        Me.txtPassword.TLabelText = "Mot de passe"
        '
        'DblProjectSqlLogin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.ClientSize = New System.Drawing.Size(400, 152)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lbcnx)
        Me.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "DblProjectSqlLogin"
        Me.Text = "Connexion à SQL Server"
        Me.Controls.SetChildIndex(Me.cmdb, 0)
        Me.Controls.SetChildIndex(Me.lbcnx, 0)
        Me.Controls.SetChildIndex(Me.txtUser, 0)
        Me.Controls.SetChildIndex(Me.txtPassword, 0)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbcnx As System.Windows.Forms.Label
    Friend WithEvents txtUser As trig.windows.TTextbox
    Friend WithEvents txtPassword As trig.windows.TTextbox

End Class
