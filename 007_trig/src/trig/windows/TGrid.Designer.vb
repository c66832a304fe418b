Namespace trig.windows
Partial Class TGrid
    Inherits System.Windows.Forms.UserControl

#Region " Windows Form Designer generated code "

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents OuterGrid As System.Windows.Forms.Panel
    Friend WithEvents Header As trig.windows.TGridHeader
    Friend WithEvents lbPrefs As System.Windows.Forms.Label
    Friend WithEvents ibtConfig As trig.windows.TIconButton
    Friend WithEvents pPrefs As System.Windows.Forms.Panel
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.OuterGrid = New System.Windows.Forms.Panel()
        Me.Header = New trig.windows.TGridHeader()
        Me.lbPrefs = New System.Windows.Forms.Label()
        Me.ibtConfig = New trig.windows.TIconButton()
        Me.pPrefs = New System.Windows.Forms.Panel()
        Me.pPrefs.SuspendLayout()
        Me.SuspendLayout()
        '
        'OuterGrid
        '
        Me.OuterGrid.BackColor = System.Drawing.SystemColors.Control
        Me.OuterGrid.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.OuterGrid.Location = New System.Drawing.Point(8, 56)
        Me.OuterGrid.Name = "OuterGrid"
        Me.OuterGrid.Size = New System.Drawing.Size(232, 136)
        Me.OuterGrid.TabIndex = 0
        '
        'Header
        '
        Me.Header.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.Header.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Header.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.Header.Location = New System.Drawing.Point(24, 16)
        Me.Header.Name = "Header"
        Me.Header.Size = New System.Drawing.Size(144, 24)
        Me.Header.TabIndex = 1
        Me.Header.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbPrefs
        '
        Me.lbPrefs.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbPrefs.BackColor = System.Drawing.Color.Transparent
        Me.lbPrefs.Location = New System.Drawing.Point(24, 0)
        Me.lbPrefs.Name = "lbPrefs"
        Me.lbPrefs.Size = New System.Drawing.Size(72, 24)
        Me.lbPrefs.TabIndex = 6
        Me.lbPrefs.Text = "Préférences"
        Me.lbPrefs.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ibtConfig
        '
        Me.ibtConfig.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ibtConfig.Cursor = System.Windows.Forms.Cursors.Hand
        Me.ibtConfig.IconResourceName = "prop.ico"
        Me.ibtConfig.Location = New System.Drawing.Point(4, 2)
        Me.ibtConfig.Name = "ibtConfig"
        Me.ibtConfig.Size = New System.Drawing.Size(20, 20)
        Me.ibtConfig.TabIndex = 5
        '
        'pPrefs
        '
        Me.pPrefs.Controls.Add(Me.lbPrefs)
        Me.pPrefs.Controls.Add(Me.ibtConfig)
        Me.pPrefs.Location = New System.Drawing.Point(48, 240)
        Me.pPrefs.Name = "pPrefs"
        Me.pPrefs.Size = New System.Drawing.Size(96, 24)
        Me.pPrefs.TabIndex = 7
        Me.pPrefs.Visible = False
        '
        'TGrid
        '
        Me.Controls.Add(Me.pPrefs)
        Me.Controls.Add(Me.Header)
        Me.Controls.Add(Me.OuterGrid)
        Me.Name = "TGrid"
        Me.Size = New System.Drawing.Size(384, 328)
        Me.pPrefs.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class

End Namespace
