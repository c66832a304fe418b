<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DblMainForm
  Inherits prisarex.ui.DblForm

  'Form overrides dispose to clean up the component list.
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
    Me.hlp = New System.Windows.Forms.HelpProvider
    Me.mnu = New System.Windows.Forms.MenuStrip
    Me.mnuProjet = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuProjCreate = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuProjOpen = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuProjLru = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuLoadFileSep = New System.Windows.Forms.ToolStripSeparator
    Me.mnuLoadFile = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuProjConfigSep = New System.Windows.Forms.ToolStripSeparator
    Me.mnuProjConfig = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuQuitSep = New System.Windows.Forms.ToolStripSeparator
    Me.mnuQuit = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuDvpt = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuDvptConfig = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuDvptThemes = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuOpenHelp = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuHelpTutorial = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuSupportRpt = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuHelpSep1 = New System.Windows.Forms.ToolStripSeparator
    Me.mnuCheckForUpdates = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuHelpWebite = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuWebsiteHome = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuWebsiteUpdates = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuHelpSep2 = New System.Windows.Forms.ToolStripSeparator
    Me.mnuWindowsExpl = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuWindowsExplDub = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuWindowsExplSamples = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuWindowsExplLogs = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuLic = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuEula = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuActivation = New System.Windows.Forms.ToolStripMenuItem
    Me.mnuHelpSep3 = New System.Windows.Forms.ToolStripSeparator
    Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem
    Me.appUpdateNotif = New prisarex.DblAppUpdateNotifCtl
    Me.refUpdateNotif = New prisarex.DblAppUpdateNotifCtl
    Me.mnu.SuspendLayout()
    Me.SuspendLayout()
    '
    'mnu
    '
    Me.mnu.BackColor = System.Drawing.Color.Transparent
    Me.mnu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuProjet, Me.mnuDvpt, Me.mnuHelp})
    Me.mnu.Location = New System.Drawing.Point(0, 0)
    Me.mnu.Name = "mnu"
    Me.mnu.Size = New System.Drawing.Size(892, 24)
    Me.mnu.TabIndex = 0
    Me.mnu.Text = "MenuStrip1"
    '
    'mnuProjet
    '
    Me.mnuProjet.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuProjCreate, Me.mnuProjOpen, Me.mnuProjLru, Me.mnuLoadFileSep, Me.mnuLoadFile, Me.mnuProjConfigSep, Me.mnuProjConfig, Me.mnuQuitSep, Me.mnuQuit})
    Me.mnuProjet.Name = "mnuProjet"
    Me.mnuProjet.Size = New System.Drawing.Size(48, 20)
    Me.mnuProjet.Text = "&Projet"
    '
    'mnuProjCreate
    '
    Me.mnuProjCreate.Name = "mnuProjCreate"
    Me.mnuProjCreate.Size = New System.Drawing.Size(216, 22)
    Me.mnuProjCreate.Text = "&Nouveau"
    '
    'mnuProjOpen
    '
    Me.mnuProjOpen.Name = "mnuProjOpen"
    Me.mnuProjOpen.Size = New System.Drawing.Size(216, 22)
    Me.mnuProjOpen.Text = "&Ouvrir un projet"
    '
    'mnuProjLru
    '
    Me.mnuProjLru.Name = "mnuProjLru"
    Me.mnuProjLru.Size = New System.Drawing.Size(216, 22)
    Me.mnuProjLru.Text = "&Récemment ouverts"
    '
    'mnuLoadFileSep
    '
    Me.mnuLoadFileSep.Name = "mnuLoadFileSep"
    Me.mnuLoadFileSep.Size = New System.Drawing.Size(213, 6)
    '
    'mnuLoadFile
    '
    Me.mnuLoadFile.Name = "mnuLoadFile"
    Me.mnuLoadFile.Size = New System.Drawing.Size(216, 22)
    Me.mnuLoadFile.Text = "&Charger un nouveau fichier"
    '
    'mnuProjConfigSep
    '
    Me.mnuProjConfigSep.Name = "mnuProjConfigSep"
    Me.mnuProjConfigSep.Size = New System.Drawing.Size(213, 6)
    '
    'mnuProjConfig
    '
    Me.mnuProjConfig.Name = "mnuProjConfig"
    Me.mnuProjConfig.Size = New System.Drawing.Size(216, 22)
    Me.mnuProjConfig.Text = "Options du &projet"
    '
    'mnuQuitSep
    '
    Me.mnuQuitSep.Name = "mnuQuitSep"
    Me.mnuQuitSep.Size = New System.Drawing.Size(213, 6)
    '
    'mnuQuit
    '
    Me.mnuQuit.Name = "mnuQuit"
    Me.mnuQuit.Size = New System.Drawing.Size(216, 22)
    Me.mnuQuit.Text = "&Quitter"
    '
    'mnuDvpt
    '
    Me.mnuDvpt.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDvptConfig, Me.mnuDvptThemes})
    Me.mnuDvpt.Name = "mnuDvpt"
    Me.mnuDvpt.Size = New System.Drawing.Size(94, 20)
    Me.mnuDvpt.Text = "&Développement"
    Me.mnuDvpt.Visible = False
    '
    'mnuDvptConfig
    '
    Me.mnuDvptConfig.Name = "mnuDvptConfig"
    Me.mnuDvptConfig.Size = New System.Drawing.Size(150, 22)
    Me.mnuDvptConfig.Text = "&Configuration"
    '
    'mnuDvptThemes
    '
    Me.mnuDvptThemes.Name = "mnuDvptThemes"
    Me.mnuDvptThemes.Size = New System.Drawing.Size(150, 22)
    Me.mnuDvptThemes.Text = "Thèmes"
    '
    'mnuHelp
    '
    Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpenHelp, Me.mnuHelpTutorial, Me.mnuSupportRpt, Me.mnuHelpSep1, Me.mnuCheckForUpdates, Me.mnuHelpWebite, Me.mnuHelpSep2, Me.mnuWindowsExpl, Me.mnuLic, Me.mnuHelpSep3, Me.mnuAbout})
    Me.mnuHelp.Name = "mnuHelp"
    Me.mnuHelp.Size = New System.Drawing.Size(24, 20)
    Me.mnuHelp.Text = "&?"
    '
    'mnuOpenHelp
    '
    Me.mnuOpenHelp.Name = "mnuOpenHelp"
    Me.mnuOpenHelp.ShortcutKeys = System.Windows.Forms.Keys.F1
    Me.mnuOpenHelp.Size = New System.Drawing.Size(254, 22)
    Me.mnuOpenHelp.Text = "&Aide"
    '
    'mnuHelpTutorial
    '
    Me.mnuHelpTutorial.Name = "mnuHelpTutorial"
    Me.mnuHelpTutorial.Size = New System.Drawing.Size(254, 22)
    Me.mnuHelpTutorial.Text = "&Tutoriels"
    '
    'mnuSupportRpt
    '
    Me.mnuSupportRpt.Name = "mnuSupportRpt"
    Me.mnuSupportRpt.Size = New System.Drawing.Size(254, 22)
    Me.mnuSupportRpt.Text = "Envoyer une demande d'assistance"
    '
    'mnuHelpSep1
    '
    Me.mnuHelpSep1.Name = "mnuHelpSep1"
    Me.mnuHelpSep1.Size = New System.Drawing.Size(251, 6)
    '
    'mnuCheckForUpdates
    '
    Me.mnuCheckForUpdates.Name = "mnuCheckForUpdates"
    Me.mnuCheckForUpdates.Size = New System.Drawing.Size(254, 22)
    Me.mnuCheckForUpdates.Text = "&Vérifier les mises à jour"
    '
    'mnuHelpWebite
    '
    Me.mnuHelpWebite.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuWebsiteHome, Me.mnuWebsiteUpdates})
    Me.mnuHelpWebite.Name = "mnuHelpWebite"
    Me.mnuHelpWebite.Size = New System.Drawing.Size(254, 22)
    Me.mnuHelpWebite.Text = "Visiter logiciel.example"
    '
    'mnuWebsiteHome
    '
    Me.mnuWebsiteHome.Name = "mnuWebsiteHome"
    Me.mnuWebsiteHome.Size = New System.Drawing.Size(235, 22)
    Me.mnuWebsiteHome.Text = "Accueil"
    '
    'mnuWebsiteUpdates
    '
    Me.mnuWebsiteUpdates.Name = "mnuWebsiteUpdates"
    Me.mnuWebsiteUpdates.Size = New System.Drawing.Size(235, 22)
    Me.mnuWebsiteUpdates.Text = "Liste des dernières mises à jour"
    '
    'mnuHelpSep2
    '
    Me.mnuHelpSep2.Name = "mnuHelpSep2"
    Me.mnuHelpSep2.Size = New System.Drawing.Size(251, 6)
    '
    'mnuWindowsExpl
    '
    Me.mnuWindowsExpl.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuWindowsExplDub, Me.mnuWindowsExplSamples, Me.mnuWindowsExplLogs})
    Me.mnuWindowsExpl.Name = "mnuWindowsExpl"
    Me.mnuWindowsExpl.Size = New System.Drawing.Size(254, 22)
    Me.mnuWindowsExpl.Text = "Ouvrir dans l'explorateur"
    '
    'mnuWindowsExplDub
    '
    Me.mnuWindowsExplDub.Name = "mnuWindowsExplDub"
    Me.mnuWindowsExplDub.Size = New System.Drawing.Size(212, 22)
    Me.mnuWindowsExplDub.Text = "Dossier personnel Prisarex"
    '
    'mnuWindowsExplSamples
    '
    Me.mnuWindowsExplSamples.Name = "mnuWindowsExplSamples"
    Me.mnuWindowsExplSamples.Size = New System.Drawing.Size(212, 22)
    Me.mnuWindowsExplSamples.Text = "Exemples"
    '
    'mnuWindowsExplLogs
    '
    Me.mnuWindowsExplLogs.Name = "mnuWindowsExplLogs"
    Me.mnuWindowsExplLogs.Size = New System.Drawing.Size(212, 22)
    Me.mnuWindowsExplLogs.Text = "Logs"
    '
    'mnuLic
    '
    Me.mnuLic.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuEula, Me.mnuActivation})
    Me.mnuLic.Name = "mnuLic"
    Me.mnuLic.Size = New System.Drawing.Size(254, 22)
    Me.mnuLic.Text = "Licence"
    '
    'mnuEula
    '
    Me.mnuEula.Name = "mnuEula"
    Me.mnuEula.Size = New System.Drawing.Size(233, 22)
    Me.mnuEula.Text = "Consulter la licence d'utilisation"
    '
    'mnuActivation
    '
    Me.mnuActivation.Name = "mnuActivation"
    Me.mnuActivation.Size = New System.Drawing.Size(233, 22)
    Me.mnuActivation.Text = "A&ctiver le logiciel"
    '
    'mnuHelpSep3
    '
    Me.mnuHelpSep3.Name = "mnuHelpSep3"
    Me.mnuHelpSep3.Size = New System.Drawing.Size(251, 6)
    '
    'mnuAbout
    '
    Me.mnuAbout.Name = "mnuAbout"
    Me.mnuAbout.Size = New System.Drawing.Size(254, 22)
    Me.mnuAbout.Text = "À propos"
    '
    'appUpdateNotif
    '
    Me.appUpdateNotif.Dock = System.Windows.Forms.DockStyle.Top
    Me.appUpdateNotif.Location = New System.Drawing.Point(0, 24)
    Me.appUpdateNotif.Name = "appUpdateNotif"
    Me.appUpdateNotif.Size = New System.Drawing.Size(892, 40)
    Me.appUpdateNotif.TabIndex = 1
    Me.appUpdateNotif.Text = "DblAppUpdateNotifCtl1"
    Me.appUpdateNotif.Visible = False
    '
    'refUpdateNotif
    '
    Me.refUpdateNotif.Dock = System.Windows.Forms.DockStyle.Top
    Me.refUpdateNotif.Location = New System.Drawing.Point(0, 64)
    Me.refUpdateNotif.Name = "refUpdateNotif"
    Me.refUpdateNotif.Size = New System.Drawing.Size(892, 40)
    Me.refUpdateNotif.TabIndex = 2
    Me.refUpdateNotif.Text = "DblAppUpdateNotifCtl1"
    Me.refUpdateNotif.Visible = False
    '
    'DblMainForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.Color.White
    Me.ClientSize = New System.Drawing.Size(892, 616)
    Me.Controls.Add(Me.refUpdateNotif)
    Me.Controls.Add(Me.appUpdateNotif)
    Me.Controls.Add(Me.mnu)
    Me.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.KeyPreview = True
    Me.Name = "DblMainForm"
    Me.hlp.SetShowHelp(Me, True)
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
    Me.Tag = "Prisarex"
    Me.Text = "Prisarex"
    Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
    Me.mnu.ResumeLayout(False)
    Me.mnu.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents hlp As System.Windows.Forms.HelpProvider
  Friend WithEvents mnu As System.Windows.Forms.MenuStrip
  Friend WithEvents mnuProjet As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuProjCreate As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuProjOpen As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuProjLru As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLoadFileSep As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuLoadFile As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuProjConfigSep As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuProjConfig As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuQuitSep As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuQuit As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDvpt As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuOpenHelp As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCheckForUpdates As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDvptConfig As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDvptThemes As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents appUpdateNotif As prisarex.DblAppUpdateNotifCtl
  Friend WithEvents refUpdateNotif As prisarex.DblAppUpdateNotifCtl
  Friend WithEvents mnuSupportRpt As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuWindowsExpl As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuWindowsExplDub As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuWindowsExplLogs As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuHelpSep1 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuHelpSep2 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuHelpSep3 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuHelpWebite As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuWebsiteHome As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuWebsiteUpdates As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuHelpTutorial As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuWindowsExplSamples As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuLic As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuEula As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuActivation As System.Windows.Forms.ToolStripMenuItem

End Class
