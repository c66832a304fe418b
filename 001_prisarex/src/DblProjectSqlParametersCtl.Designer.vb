<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblProjectSqlParametersCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.txtServer = New trig.windows.TTextbox
        Me.txtDatabase = New trig.windows.TTextbox
        Me.chkTrusted = New System.Windows.Forms.CheckBox
        Me.txtUser = New trig.windows.TTextbox
        Me.txtPassword = New trig.windows.TTextbox
        Me.SuspendLayout()
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(8, 8)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(368, 23)
        Me.txtServer.TabIndex = 0
        Me.txtServer.TButtonIconResourceName = Nothing
        Me.txtServer.TLabelSize = 120
        Me.txtServer.TLabelText = "Serveur"
        '
        'txtDatabase
        '
        Me.txtDatabase.Location = New System.Drawing.Point(8, 36)
        Me.txtDatabase.Name = "txtDatabase"
        Me.txtDatabase.Size = New System.Drawing.Size(368, 23)
        Me.txtDatabase.TabIndex = 1
        Me.txtDatabase.TButtonIconResourceName = Nothing
        Me.txtDatabase.TLabelSize = 120
        Me.txtDatabase.TLabelText = "Base de données"
        '
        'chkTrusted
        '
        Me.chkTrusted.AutoSize = True
        Me.chkTrusted.Checked = True
        Me.chkTrusted.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTrusted.Location = New System.Drawing.Point(128, 66)
        Me.chkTrusted.Name = "chkTrusted"
        Me.chkTrusted.Size = New System.Drawing.Size(160, 18)
        Me.chkTrusted.TabIndex = 2
        Me.chkTrusted.Text = "Authentification Windows"
        Me.chkTrusted.UseVisualStyleBackColor = True
        '
        'txtUser
        '
        Me.txtUser.Enabled = False
        Me.txtUser.Location = New System.Drawing.Point(8, 92)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(368, 23)
        Me.txtUser.TabIndex = 3
        Me.txtUser.TButtonIconResourceName = Nothing
        Me.txtUser.TLabelSize = 120
        Me.txtUser.TLabelText = "Utilisateur"
        '
        'txtPassword
        '
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(8, 120)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(368, 23)
        Me.txtPassword.TabIndex = 4
        Me.txtPassword.TButtonIconResourceName = Nothing
        Me.txtPassword.TLabelSize = 120
        Me.txtPassword.TLabelText = "Mot de passe"
        '
        'DblProjectSqlParametersCtl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.chkTrusted)
        Me.Controls.Add(Me.txtDatabase)
        Me.Controls.Add(Me.txtServer)
        Me.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "DblProjectSqlParametersCtl"
        Me.Size = New System.Drawing.Size(400, 160)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtServer As trig.windows.TTextbox
    Friend WithEvents txtDatabase As trig.windows.TTextbox
    Friend WithEvents chkTrusted As System.Windows.Forms.CheckBox
    Friend WithEvents txtUser As trig.windows.TTextbox
    Friend WithEvents txtPassword As trig.windows.TTextbox

End Class
