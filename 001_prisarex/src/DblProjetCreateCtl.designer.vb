<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblProjetCreateCtl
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
        Me.txtNom = New trig.windows.TTextbox
        Me.fbdPath = New System.Windows.Forms.FolderBrowserDialog
        Me.txtPath = New trig.windows.TTextbox
        Me.btBrowse = New System.Windows.Forms.LinkLabel
        Me.cbType = New trig.windows.TCombobox
        Me.psql = New prisarex.DblProjectSqlParametersCtl
        Me.SuspendLayout()
        '
        'txtNom
        '
        Me.txtNom.Location = New System.Drawing.Point(8, 8)
        Me.txtNom.Name = "txtNom"
        Me.txtNom.Size = New System.Drawing.Size(368, 26)
        Me.txtNom.TabIndex = 0
        Me.txtNom.TButtonIconResourceName = Nothing
        Me.txtNom.TLabelSize = 120
        Me.txtNom.TLabelText = "Nom du projet"
        Me.txtNom.TProperties.LocalLabelLayout = trig.windows.TControlLabelLayout.Left
        '
        'txtPath
        '
        Me.txtPath.Location = New System.Drawing.Point(8, 52)
        Me.txtPath.Name = "txtPath"
        Me.txtPath.Size = New System.Drawing.Size(476, 23)
        Me.txtPath.TabIndex = 1
        Me.txtPath.TButtonIconResourceName = Nothing
        Me.txtPath.TLabelSize = 120
        Me.txtPath.TLabelText = "Emplacement"
        Me.txtPath.TMaxLength = 0
        '
        'btBrowse
        '
        Me.btBrowse.AutoSize = True
        Me.btBrowse.Location = New System.Drawing.Point(492, 55)
        Me.btBrowse.Name = "btBrowse"
        Me.btBrowse.Size = New System.Drawing.Size(51, 14)
        Me.btBrowse.TabIndex = 2
        Me.btBrowse.TabStop = True
        Me.btBrowse.Text = "Parcourir"
        Me.btBrowse.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cbType
        '
        Me.cbType.Location = New System.Drawing.Point(8, 96)
        Me.cbType.Name = "cbType"
        Me.cbType.Size = New System.Drawing.Size(368, 21)
        Me.cbType.TabIndex = 3
        Me.cbType.TButtonIconResourceName = Nothing
        Me.cbType.TLabelSize = 120
        Me.cbType.TLabelText = "Stockage"
        Me.cbType.TNull = False
        '
        'psql
        '
        Me.psql.Location = New System.Drawing.Point(0, 120)
        Me.psql.Name = "psql"
        Me.psql.Size = New System.Drawing.Size(400, 160)
        Me.psql.TabIndex = 4
        Me.psql.Visible = False
        '
        'DblProjetCreateCtl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Controls.Add(Me.psql)
        Me.Controls.Add(Me.cbType)
        Me.Controls.Add(Me.txtNom)
        Me.Controls.Add(Me.btBrowse)
        Me.Controls.Add(Me.txtPath)
        Me.Font = New System.Drawing.Font("Arial", 8.25!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.Name = "DblProjetCreateCtl"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 12)
        Me.Size = New System.Drawing.Size(546, 295)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtNom As trig.windows.TTextbox
    Friend WithEvents fbdPath As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents txtPath As trig.windows.TTextbox
    Friend WithEvents btBrowse As System.Windows.Forms.LinkLabel
    Friend WithEvents cbType As trig.windows.TCombobox
    Friend WithEvents psql As prisarex.DblProjectSqlParametersCtl

End Class
