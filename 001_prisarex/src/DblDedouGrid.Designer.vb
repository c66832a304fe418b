<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblDedouGrid
  Inherits DblDedupGridBase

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

  Private components As System.ComponentModel.IContainer

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Me.cxmenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.mnuRetain = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuGroupCmdSep = New System.Windows.Forms.ToolStripSeparator
    Me.mnuSetRef = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuGroupAsNew = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuGroupAsExisting = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuRemoveFromGroup = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuEditSep = New System.Windows.Forms.ToolStripSeparator
    Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuDevSep = New System.Windows.Forms.ToolStripSeparator
    Me.mnuDevScoreDetails = New System.Windows.Forms.ToolStripMenuItem
    CType(Me.bindsrc, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.cxmenu.SuspendLayout()
    Me.SuspendLayout()
    '
    'cxmenu
    '
    Me.cxmenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRetain, Me.mnuDelete, Me.mnuGroupCmdSep, Me.mnuSetRef, Me.mnuGroupAsNew, Me.mnuGroupAsExisting, Me.mnuRemoveFromGroup, Me.mnuEditSep, Me.mnuEdit, Me.mnuDevSep, Me.mnuDevScoreDetails})
    Me.cxmenu.Name = "cxmenu"
    Me.cxmenu.Size = New System.Drawing.Size(240, 220)
    '
    'mnuRetain
    '
    Me.mnuRetain.Name = "mnuRetain"
    Me.mnuRetain.Size = New System.Drawing.Size(239, 22)
    Me.mnuRetain.Text = "Conserver"
    '
    'mnuDelete
    '
    Me.mnuDelete.Name = "mnuDelete"
    Me.mnuDelete.Size = New System.Drawing.Size(239, 22)
    Me.mnuDelete.Text = "Supprimer"
    '
    'mnuGroupCmdSep
    '
    Me.mnuGroupCmdSep.Name = "mnuGroupCmdSep"
    Me.mnuGroupCmdSep.Size = New System.Drawing.Size(236, 6)
    '
    'mnuSetRef
    '
    Me.mnuSetRef.Name = "mnuSetRef"
    Me.mnuSetRef.Size = New System.Drawing.Size(239, 22)
    Me.mnuSetRef.Text = "Définir comme référence"
    '
    'mnuGroupAsNew
    '
    Me.mnuGroupAsNew.Name = "mnuGroupAsNew"
    Me.mnuGroupAsNew.Size = New System.Drawing.Size(239, 22)
    Me.mnuGroupAsNew.Text = "Réunir dans un nouveau groupe"
    '
    'mnuGroupAsExisting
    '
    Me.mnuGroupAsExisting.Name = "mnuGroupAsExisting"
    Me.mnuGroupAsExisting.Size = New System.Drawing.Size(239, 22)
    Me.mnuGroupAsExisting.Text = "(Réunir dans)"
    '
    'mnuRemoveFromGroup
    '
    Me.mnuRemoveFromGroup.Name = "mnuRemoveFromGroup"
    Me.mnuRemoveFromGroup.Size = New System.Drawing.Size(239, 22)
    Me.mnuRemoveFromGroup.Text = "Dégrouper"
    '
    'mnuEditSep
    '
    Me.mnuEditSep.Name = "mnuEditSep"
    Me.mnuEditSep.Size = New System.Drawing.Size(236, 6)
    '
    'mnuEdit
    '
    Me.mnuEdit.Name = "mnuEdit"
    Me.mnuEdit.Size = New System.Drawing.Size(239, 22)
    Me.mnuEdit.Text = "Modifier l'adresse"
    '
    'mnuDevSep
    '
    Me.mnuDevSep.Name = "mnuDevSep"
    Me.mnuDevSep.Size = New System.Drawing.Size(236, 6)
    '
    'mnuDevScoreDetails
    '
    Me.mnuDevScoreDetails.Name = "mnuDevScoreDetails"
    Me.mnuDevScoreDetails.Size = New System.Drawing.Size(239, 22)
    Me.mnuDevScoreDetails.Text = "Détails du % de similarité"
    '
    'DblDedouGrid
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Name = "DblDedouGrid"
    Me.Size = New System.Drawing.Size(831, 604)
    CType(Me.bindsrc, System.ComponentModel.ISupportInitialize).EndInit()
    Me.cxmenu.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents cxmenu As System.Windows.Forms.ContextMenuStrip
  Friend WithEvents mnuRemoveFromGroup As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuGroupAsNew As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuSetRef As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuGroupAsExisting As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDevSep As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuDevScoreDetails As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuEditSep As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuRetain As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuGroupCmdSep As System.Windows.Forms.ToolStripSeparator

End Class
