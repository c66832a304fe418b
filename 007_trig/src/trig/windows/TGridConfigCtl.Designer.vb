Namespace trig.windows
Partial Class TGridConfigCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents pToolbar As System.Windows.Forms.Panel
    Friend WithEvents tbEdit As System.Windows.Forms.ToolBar
    Friend WithEvents tbbMoveRowUp As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbMoveRowDown As System.Windows.Forms.ToolBarButton
    Friend WithEvents il As System.Windows.Forms.ImageList

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: the following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.pToolbar = New System.Windows.Forms.Panel
        Me.tbEdit = New System.Windows.Forms.ToolBar
        Me.tbbMoveRowUp = New System.Windows.Forms.ToolBarButton
        Me.tbbMoveRowDown = New System.Windows.Forms.ToolBarButton
        Me.il = New System.Windows.Forms.ImageList(Me.components)
        Me.pToolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'pToolbar
        '
        Me.pToolbar.Controls.Add(Me.tbEdit)
        Me.pToolbar.Location = New System.Drawing.Point(16, 8)
        Me.pToolbar.Name = "pToolbar"
        Me.pToolbar.Size = New System.Drawing.Size(272, 24)
        Me.pToolbar.TabIndex = 3
        '
        'tbEdit
        '
        Me.tbEdit.Appearance = System.Windows.Forms.ToolBarAppearance.Flat
        Me.tbEdit.AutoSize = False
        Me.tbEdit.Buttons.AddRange(New System.Windows.Forms.ToolBarButton() {Me.tbbMoveRowUp, Me.tbbMoveRowDown})
        Me.tbEdit.ButtonSize = New System.Drawing.Size(20, 20)
        Me.tbEdit.Divider = False
        Me.tbEdit.Dock = System.Windows.Forms.DockStyle.None
        Me.tbEdit.DropDownArrows = True
        Me.tbEdit.ImageList = Me.il
        Me.tbEdit.Location = New System.Drawing.Point(0, 0)
        Me.tbEdit.Name = "tbEdit"
        Me.tbEdit.ShowToolTips = True
        Me.tbEdit.Size = New System.Drawing.Size(144, 25)
        Me.tbEdit.TabIndex = 0
        '
        'tbbMoveRowUp
        '
        Me.tbbMoveRowUp.ToolTipText = "Déplacer les lignes sélectionnées vers le haut"
        '
        'tbbMoveRowDown
        '
        Me.tbbMoveRowDown.ToolTipText = "Déplacer les lignes sélectionnées vers le bas"
        '
        'il
        '
        Me.il.ImageSize = New System.Drawing.Size(16, 16)
        Me.il.TransparentColor = System.Drawing.Color.Transparent
        '
        'BaseGridConfigCtl
        '
        Me.Controls.Add(Me.pToolbar)
        Me.Name = "BaseGridConfigCtl"
        Me.Size = New System.Drawing.Size(392, 312)
        Me.pToolbar.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
