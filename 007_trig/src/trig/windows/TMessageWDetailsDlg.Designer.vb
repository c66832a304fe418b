Namespace trig.windows
Partial Class TMessageWDetailsDlg
	Inherits System.Windows.Forms.Form

#Region " Windows Form Locals "
	Private components As System.ComponentModel.IContainer
	Friend WithEvents pIcon As System.Windows.Forms.PictureBox
	Friend WithEvents lbMessage As System.Windows.Forms.Label
	Friend WithEvents btClose As System.Windows.Forms.Button
	Friend WithEvents btDetails As System.Windows.Forms.Button
	Friend WithEvents btCopy As System.Windows.Forms.Button
	Friend WithEvents txtDetails As System.Windows.Forms.TextBox
#End Region

	'Form overrides dispose to clean up the component list.
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	' NOTE: The following procedure is required by the Windows Form Designer
	' It can be modified using the Windows Form Designer.  
	' Do not modify it using the code editor.
#Region " Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.pIcon = New System.Windows.Forms.PictureBox
		Me.lbMessage = New System.Windows.Forms.Label
		Me.btClose = New System.Windows.Forms.Button
		Me.btDetails = New System.Windows.Forms.Button
		Me.txtDetails = New System.Windows.Forms.TextBox
		Me.btCopy = New System.Windows.Forms.Button
		CType(Me.pIcon, System.ComponentModel.ISupportInitialize).BeginInit()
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
		Me.lbMessage.Size = New System.Drawing.Size(352, 48)
		Me.lbMessage.TabIndex = 1
		Me.lbMessage.Text = "---"
		'
		'btClose
		'
		Me.btClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btClose.Location = New System.Drawing.Point(312, 248)
		Me.btClose.Name = "btClose"
		Me.btClose.Size = New System.Drawing.Size(96, 23)
		Me.btClose.TabIndex = 4
		Me.btClose.Text = "&Fermer"
		'
		'btDetails
		'
		Me.btDetails.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
		Me.btDetails.Location = New System.Drawing.Point(8, 248)
		Me.btDetails.Name = "btDetails"
		Me.btDetails.Size = New System.Drawing.Size(96, 23)
		Me.btDetails.TabIndex = 4
		Me.btDetails.Text = "&Détails"
		'
		'txtDetails
		'
		Me.txtDetails.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
						Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.txtDetails.Location = New System.Drawing.Point(9, 60)
		Me.txtDetails.Multiline = True
		Me.txtDetails.Name = "txtDetails"
		Me.txtDetails.ReadOnly = True
		Me.txtDetails.Size = New System.Drawing.Size(400, 180)
		Me.txtDetails.TabIndex = 5
		'
		'btCopy
		'
		Me.btCopy.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.btCopy.Location = New System.Drawing.Point(208, 248)
		Me.btCopy.Name = "btCopy"
		Me.btCopy.Size = New System.Drawing.Size(96, 23)
		Me.btCopy.TabIndex = 6
		Me.btCopy.Text = "&Copier"
		'
		'TMessageWDetailsDlg
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.CancelButton = Me.btClose
		Me.ClientSize = New System.Drawing.Size(418, 280)
		Me.Controls.Add(Me.btCopy)
		Me.Controls.Add(Me.txtDetails)
		Me.Controls.Add(Me.btClose)
		Me.Controls.Add(Me.lbMessage)
		Me.Controls.Add(Me.pIcon)
		Me.Controls.Add(Me.btDetails)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "TMessageWDetailsDlg"
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Erreur"
		CType(Me.pIcon, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
#End Region

End Class
End Namespace
