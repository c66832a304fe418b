<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblDedupGrid
    Inherits DblDedupGridBase

    'la substitution de la méthode Dispose sert à nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.cxmenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuKeep = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem
        Me.mnuEditSep = New System.Windows.Forms.ToolStripSeparator
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem
        CType(Me.bindsrc, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cxmenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'cxmenu
        '
        Me.cxmenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuKeep, Me.mnuDelete, Me.mnuEditSep, Me.mnuEdit})
        Me.cxmenu.Name = "cxmenu"
        Me.cxmenu.Size = New System.Drawing.Size(169, 76)
        '
        'mnuKeep
        '
        Me.mnuKeep.Name = "mnuKeep"
        Me.mnuKeep.Size = New System.Drawing.Size(168, 22)
        Me.mnuKeep.Text = "Conserver"
        '
        'mnuDelete
        '
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.Size = New System.Drawing.Size(168, 22)
        Me.mnuDelete.Text = "Supprimer"
        '
        'mnuEditSep
        '
        Me.mnuEditSep.Name = "mnuEditSep"
        Me.mnuEditSep.Size = New System.Drawing.Size(165, 6)
        '
        'mnuEdit
        '
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(168, 22)
        Me.mnuEdit.Text = "Modifier l'adresse"
        '
        'DblDedupGrid
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.Name = "DblDedupGrid"
        CType(Me.bindsrc, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cxmenu.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents cxmenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents mnuEditSep As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuKeep As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem

End Class
