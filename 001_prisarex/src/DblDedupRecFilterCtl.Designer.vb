<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblDedupRecFilterCtl
    Inherits System.Windows.Forms.UserControl

    'UserControl remplace la méthode Dispose pour nettoyer la liste des composants.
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

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.optPointés = New System.Windows.Forms.RadioButton()
        Me.optToutes = New System.Windows.Forms.RadioButton()
        Me.optTrouvés = New System.Windows.Forms.RadioButton()
        Me.optGrp = New System.Windows.Forms.RadioButton()
        Me.pLignes = New System.Windows.Forms.Panel()
        Me.optLDoublons = New System.Windows.Forms.RadioButton()
        Me.optLDdbl = New System.Windows.Forms.RadioButton()
        Me.optLignes = New System.Windows.Forms.RadioButton()
        Me.pGrp = New System.Windows.Forms.Panel()
        Me.lbfilter = New System.Windows.Forms.Label()
        Me.optSortName = New System.Windows.Forms.RadioButton()
        Me.optSortMatches = New System.Windows.Forms.RadioButton()
        Me.optSortMaxScore = New System.Windows.Forms.RadioButton()
        Me.lbsort = New System.Windows.Forms.Label()
        Me.pGrpSort = New System.Windows.Forms.Panel()
        Me.pScoreFlt = New System.Windows.Forms.Panel()
        Me.tbScoreFlt = New prisarex.ui.DblTrackbar()
        Me.lbScoreFlt = New System.Windows.Forms.Label()
        Me.pLignes.SuspendLayout()
        Me.pGrp.SuspendLayout()
        Me.pGrpSort.SuspendLayout()
        Me.pScoreFlt.SuspendLayout()
        CType(Me.tbScoreFlt, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'optPointés
        '
        Me.optPointés.AutoSize = True
        Me.optPointés.Location = New System.Drawing.Point(32, 32)
        Me.optPointés.Name = "optPointés"
        Me.optPointés.Size = New System.Drawing.Size(66, 17)
        Me.optPointés.TabIndex = 1
        Me.optPointés.TabStop = True
        Me.optPointés.Text = "Pointées"
        Me.optPointés.UseVisualStyleBackColor = True
        '
        'optToutes
        '
        Me.optToutes.AutoSize = True
        Me.optToutes.Location = New System.Drawing.Point(32, 80)
        Me.optToutes.Name = "optToutes"
        Me.optToutes.Size = New System.Drawing.Size(104, 17)
        Me.optToutes.TabIndex = 3
        Me.optToutes.TabStop = True
        Me.optToutes.Text = "Toutes les lignes"
        Me.optToutes.UseVisualStyleBackColor = True
        '
        'optTrouvés
        '
        Me.optTrouvés.AutoSize = True
        Me.optTrouvés.Checked = True
        Me.optTrouvés.Location = New System.Drawing.Point(32, 56)
        Me.optTrouvés.Name = "optTrouvés"
        Me.optTrouvés.Size = New System.Drawing.Size(70, 17)
        Me.optTrouvés.TabIndex = 2
        Me.optTrouvés.TabStop = True
        Me.optTrouvés.Text = "Trouvées"
        Me.optTrouvés.UseVisualStyleBackColor = True
        '
        'optGrp
        '
        Me.optGrp.AutoSize = True
        Me.optGrp.Checked = True
        Me.optGrp.Location = New System.Drawing.Point(0, 88)
        Me.optGrp.Name = "optGrp"
        Me.optGrp.Padding = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.optGrp.Size = New System.Drawing.Size(73, 17)
        Me.optGrp.TabIndex = 2
        Me.optGrp.TabStop = True
        Me.optGrp.Text = "Groupes"
        Me.optGrp.UseVisualStyleBackColor = True
        '
        'pLignes
        '
        Me.pLignes.Controls.Add(Me.optLDoublons)
        Me.pLignes.Controls.Add(Me.optLDdbl)
        Me.pLignes.Location = New System.Drawing.Point(0, 25)
        Me.pLignes.Name = "pLignes"
        Me.pLignes.Size = New System.Drawing.Size(176, 55)
        Me.pLignes.TabIndex = 1
        '
        'optLDoublons
        '
        Me.optLDoublons.AutoSize = True
        Me.optLDoublons.Location = New System.Drawing.Point(32, 32)
        Me.optLDoublons.Name = "optLDoublons"
        Me.optLDoublons.Size = New System.Drawing.Size(70, 17)
        Me.optLDoublons.TabIndex = 1
        Me.optLDoublons.Text = "Doublons"
        Me.optLDoublons.UseVisualStyleBackColor = True
        '
        'optLDdbl
        '
        Me.optLDdbl.AutoSize = True
        Me.optLDdbl.Checked = True
        Me.optLDdbl.Location = New System.Drawing.Point(32, 8)
        Me.optLDdbl.Name = "optLDdbl"
        Me.optLDdbl.Size = New System.Drawing.Size(121, 17)
        Me.optLDdbl.TabIndex = 0
        Me.optLDdbl.TabStop = True
        Me.optLDdbl.Text = "Fichier dédoublonné"
        Me.optLDdbl.UseVisualStyleBackColor = True
        '
        'optLignes
        '
        Me.optLignes.AutoSize = True
        Me.optLignes.Location = New System.Drawing.Point(0, 0)
        Me.optLignes.Name = "optLignes"
        Me.optLignes.Padding = New System.Windows.Forms.Padding(8, 8, 0, 0)
        Me.optLignes.Size = New System.Drawing.Size(64, 25)
        Me.optLignes.TabIndex = 0
        Me.optLignes.Text = "Lignes"
        Me.optLignes.UseVisualStyleBackColor = False
        '
        'pGrp
        '
        Me.pGrp.AutoSize = True
        Me.pGrp.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.pGrp.Controls.Add(Me.lbfilter)
        Me.pGrp.Controls.Add(Me.optTrouvés)
        Me.pGrp.Controls.Add(Me.optToutes)
        Me.pGrp.Controls.Add(Me.optPointés)
        Me.pGrp.Location = New System.Drawing.Point(0, 104)
        Me.pGrp.Name = "pGrp"
        Me.pGrp.Size = New System.Drawing.Size(163, 100)
        Me.pGrp.TabIndex = 3
        '
        'lbfilter
        '
        Me.lbfilter.AutoSize = True
        Me.lbfilter.Location = New System.Drawing.Point(24, 8)
        Me.lbfilter.Name = "lbfilter"
        Me.lbfilter.Size = New System.Drawing.Size(136, 13)
        Me.lbfilter.TabIndex = 0
        Me.lbfilter.Text = "Inclure les lignes suivantes:"
        Me.lbfilter.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'optSortName
        '
        Me.optSortName.AutoSize = True
        Me.optSortName.Location = New System.Drawing.Point(24, 56)
        Me.optSortName.Name = "optSortName"
        Me.optSortName.Size = New System.Drawing.Size(47, 17)
        Me.optSortName.TabIndex = 2
        Me.optSortName.Text = "Nom"
        Me.optSortName.UseVisualStyleBackColor = True
        '
        'optSortMatches
        '
        Me.optSortMatches.AutoSize = True
        Me.optSortMatches.Location = New System.Drawing.Point(24, 80)
        Me.optSortMatches.Name = "optSortMatches"
        Me.optSortMatches.Size = New System.Drawing.Size(123, 17)
        Me.optSortMatches.TabIndex = 3
        Me.optSortMatches.Text = "Nombre de doublons"
        Me.optSortMatches.UseVisualStyleBackColor = True
        '
        'optSortMaxScore
        '
        Me.optSortMaxScore.AutoSize = True
        Me.optSortMaxScore.Checked = True
        Me.optSortMaxScore.Location = New System.Drawing.Point(24, 32)
        Me.optSortMaxScore.Name = "optSortMaxScore"
        Me.optSortMaxScore.Size = New System.Drawing.Size(109, 17)
        Me.optSortMaxScore.TabIndex = 1
        Me.optSortMaxScore.TabStop = True
        Me.optSortMaxScore.Text = "Meilleure similarité"
        Me.optSortMaxScore.UseVisualStyleBackColor = True
        '
        'lbsort
        '
        Me.lbsort.AutoSize = True
        Me.lbsort.Location = New System.Drawing.Point(8, 8)
        Me.lbsort.Name = "lbsort"
        Me.lbsort.Size = New System.Drawing.Size(49, 13)
        Me.lbsort.TabIndex = 0
        Me.lbsort.Text = "Trier par:"
        Me.lbsort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pGrpSort
        '
        Me.pGrpSort.Controls.Add(Me.optSortName)
        Me.pGrpSort.Controls.Add(Me.optSortMatches)
        Me.pGrpSort.Controls.Add(Me.lbsort)
        Me.pGrpSort.Controls.Add(Me.optSortMaxScore)
        Me.pGrpSort.Location = New System.Drawing.Point(216, 104)
        Me.pGrpSort.Name = "pGrpSort"
        Me.pGrpSort.Size = New System.Drawing.Size(160, 104)
        Me.pGrpSort.TabIndex = 4
        Me.pGrpSort.Visible = False
        '
        'pScoreFlt
        '
        Me.pScoreFlt.Controls.Add(Me.tbScoreFlt)
        Me.pScoreFlt.Controls.Add(Me.lbScoreFlt)
        Me.pScoreFlt.Location = New System.Drawing.Point(0, 208)
        Me.pScoreFlt.Name = "pScoreFlt"
        Me.pScoreFlt.Size = New System.Drawing.Size(376, 80)
        Me.pScoreFlt.TabIndex = 5
        '
        'tbScoreFlt
        '
        Me.tbScoreFlt.Location = New System.Drawing.Point(24, 32)
        Me.tbScoreFlt.Name = "tbScoreFlt"
        Me.tbScoreFlt.Size = New System.Drawing.Size(336, 45)
        Me.tbScoreFlt.TabIndex = 1
        Me.tbScoreFlt.Value = 100
        '
        'lbScoreFlt
        '
        Me.lbScoreFlt.AutoSize = True
        Me.lbScoreFlt.Location = New System.Drawing.Point(24, 16)
        Me.lbScoreFlt.Name = "lbScoreFlt"
        Me.lbScoreFlt.Size = New System.Drawing.Size(162, 13)
        Me.lbScoreFlt.TabIndex = 0
        Me.lbScoreFlt.Text = "% de similarité inférieur ou égal à:"
        Me.lbScoreFlt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'DblDedupRecFilterCtl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Controls.Add(Me.pScoreFlt)
        Me.Controls.Add(Me.pGrpSort)
        Me.Controls.Add(Me.optGrp)
        Me.Controls.Add(Me.pGrp)
        Me.Controls.Add(Me.pLignes)
        Me.Controls.Add(Me.optLignes)
        Me.Name = "DblDedupRecFilterCtl"
        Me.Size = New System.Drawing.Size(379, 291)
        Me.pLignes.ResumeLayout(False)
        Me.pLignes.PerformLayout()
        Me.pGrp.ResumeLayout(False)
        Me.pGrp.PerformLayout()
        Me.pGrpSort.ResumeLayout(False)
        Me.pGrpSort.PerformLayout()
        Me.pScoreFlt.ResumeLayout(False)
        Me.pScoreFlt.PerformLayout()
        CType(Me.tbScoreFlt, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents optToutes As System.Windows.Forms.RadioButton
    Friend WithEvents optTrouvés As System.Windows.Forms.RadioButton
    Friend WithEvents optPointés As System.Windows.Forms.RadioButton
    Friend WithEvents optGrp As System.Windows.Forms.RadioButton
    Friend WithEvents pLignes As System.Windows.Forms.Panel
    Friend WithEvents optLignes As System.Windows.Forms.RadioButton
    Friend WithEvents pGrp As System.Windows.Forms.Panel
    Friend WithEvents optLDoublons As System.Windows.Forms.RadioButton
    Friend WithEvents optLDdbl As System.Windows.Forms.RadioButton
    Friend WithEvents lbfilter As System.Windows.Forms.Label
    Friend WithEvents lbsort As System.Windows.Forms.Label
    Friend WithEvents optSortMatches As System.Windows.Forms.RadioButton
    Friend WithEvents optSortName As System.Windows.Forms.RadioButton
    Friend WithEvents optSortMaxScore As System.Windows.Forms.RadioButton
    Friend WithEvents pGrpSort As System.Windows.Forms.Panel
    Friend WithEvents pScoreFlt As System.Windows.Forms.Panel
    Friend WithEvents lbScoreFlt As System.Windows.Forms.Label
    Friend WithEvents tbScoreFlt As prisarex.ui.DblTrackbar

End Class
