' Runs the application's main window, built around one view host docked over the form and the
' project that is open in it. Startup goes from DblInitialiser through DblInitForm and
' DblInitProjects, which opens a project file (the one passed in, else the most recent one) or
' falls back to the user's default project. Every path that makes a project current ends in
' DblInitCurrentProject, which sets the title, initialises the host, restores settings, enables
' the menus and queues a reference-update check. Background checks run on thread-pool threads and
' hand their notifications back to the UI thread through Invoke. Settings are saved on close and
' before any refresh rebuilds the host.
Imports prisarex.ui
Imports trig
Imports trig.windows
Imports trig.trig_lib

Public Class DblMainForm : Inherits DblForm
  ''' <summary>
  ''' Replaced as a whole by DblSetViewHost. It is declared WithEvents so that its state changes
  ''' drive which menus are enabled.
  ''' </summary>
  Private WithEvents vh As DblViewHost


  ''' <summary>
  ''' Declared WithEvents so that changes to the project history rebuild the recent-projects menu.
  ''' </summary>
  Private WithEvents m_app As DblApp
  Private m_prj As DblProjet
  ''' <summary>
  ''' Bounds restored from project settings and applied in OnLoad. It stays empty when no bounds
  ''' were saved or the saved position is off-screen, which leaves the default placement.
  ''' </summary>
  Private m_initBounds As Rectangle
  ''' <summary>
  ''' Stays Nothing until the background version check assigns it. It also stays Nothing if that
  ''' check throws first.
  ''' </summary>
  Private m_AppUpdateAvailable As Boolean?


  Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    ' Set before the base OnLoad, so the restored bounds are already in place when the Load event
    ' is raised.
    If m_initBounds.IsEmpty = False Then
      Me.Bounds = m_initBounds
    End If

    MyBase.OnLoad(e)
  End Sub

  ''' <summary>
  ''' Always returns True. A failure to open a project falls back to the default project and is not
  ''' reported through the result. m_app must be assigned before DblInitForm, because the dev menu
  ''' reads m_app.DevMode.
  ''' </summary>
  Public Function DblInitialiser(ByVal app As DblApp, ByVal projetInit As String) As Boolean

    m_app = app
    DblInitForm()
    DblInitProjects(projetInit)
    Me.appUpdateNotif.Visible = False

    ' The version check runs off the UI thread and shows its notification later through Invoke.
    Threading.ThreadPool.QueueUserWorkItem(AddressOf Me.DblCheckForAppUpdates)

    Me.Show()

    Return True

  End Function

  Private Sub DblInitForm()
    ' Always starts with the vertical-panel host. It stays hidden until a project is initialised.
    DblSetViewHost(GetType(DblMainViewVPanel))
    Me.mnu.BackColor = Color.Transparent
    DblInitDevMenu()
    ' The menus stay disabled until DblInitCurrentProject enables them.
    DblEnableMenu(False)
    DblInitHelpProvider()
  End Sub

  Private Sub DblInitHelpProvider()
    Const DOC_BASE_NAME = "prisarex.chm"

    ' A configured directory is resolved to a full path, so a relative value is taken against the
    ' current directory. With no directory configured, the folder of this assembly is used. For
    ' example, "doc" with current directory C:\app gives C:\app\doc\prisarex.chm.
    Dim docDir = My.MySettings.Default.docDirectory

    If Not String.IsNullOrEmpty(docDir) Then
      docDir = IO.Path.GetFullPath(docDir)
    Else
      docDir = IO.Path.GetDirectoryName((Me.GetType.Assembly).Location)
    End If

    Dim chmPath As String = IO.Path.Combine(docDir, DOC_BASE_NAME)

    hlp.HelpNamespace = chmPath
  End Sub

  Private Sub DblInitDevMenu()
    ' In dev mode, one menu item is built per available theme and tagged with the theme object.
    ' The checked item is the one whose location matches the current theme, compared ignoring
    ' case.
    mnuDvpt.Visible = m_app.DevMode
    If m_app.DevMode Then
      Dim currThemePath = DblTheme.Current.Location
      Dim i As System.Int32

      mnuDvptThemes.DropDownItems.Clear()

      For Each thm In DblApp.GetAvailableThemes
        Dim item As New ToolStripMenuItem

        item.Tag = thm
        item.Text = thm.Name
        item.Checked = (String.Compare(thm.Location, currThemePath, True) = 0)

        mnuDvptThemes.DropDownItems.Add(item)

        i += 1
      Next

      mnuDvptThemes.Enabled = (mnuDvptThemes.DropDownItems.Count > 0)

    End If

  End Sub

  ''' <summary>
  ''' prjOpen really means "the default project is still needed". It becomes False only when
  ''' DblOpenProject returns True.
  ''' </summary>
  Private Sub DblInitProjects(ByVal projetInit As String)

    Dim prjOpen = True, _
      lrup As IList(Of String) = m_app.MruProjects

    DblUpdateMruProjects(lrup)

    Try

      ' With no path given, the most recent project is used. For example, an empty projetInit with
      ' recent list [A, B] tries A.
      If String.IsNullOrEmpty(projetInit) = True AndAlso (lrup Is Nothing = False AndAlso lrup.Count > 0) Then
        projetInit = lrup.Item(0)
      End If

      ' A missing file is skipped here without the warning that DblOpenProject would show, and the
      ' default project is opened instead.
      If String.IsNullOrEmpty(projetInit) = False AndAlso IO.File.Exists(projetInit) Then
        ' Passing appinit = True lets auto-login projects open without the login dialog.
        prjOpen = Not DblOpenProject(projetInit, True)
      End If

    Catch ex As Exception
      ' Exceptions are only logged, and startup then continues with the default project.
      TLog.LogWrite(ex)
    End Try


    If prjOpen Then
      'ouvrir projet standard de l'usager
      DblOpenOrCreateDefaultProject()
    End If

  End Sub

  ''' <summary>
  ''' Applies the theme stored in the clicked item's Tag and leaves exactly that item checked. It
  ''' records the theme location in user settings, then rebuilds the form through DblRefresh.
  ''' </summary>
  Private Sub DblSetCurrentTheme(ByVal thm As ToolStripMenuItem)
    Dim theme = DirectCast(thm.Tag, DblTheme)

    DblApp.SetCurrentTheme(theme)

    For Each curitem As ToolStripMenuItem In mnuDvptThemes.DropDownItems
      curitem.Checked = curitem Is thm
    Next

    My.MySettings.Default.currentTheme = theme.Location

    DblRefresh()

  End Sub

  Private Sub DblSetViewHost(ByVal vhtype As Type)
    ' vhtype must derive from DblViewHost and have a parameterless constructor.
    Dim v As DblViewHost = Activator.CreateInstance(vhtype)

    If vh Is Nothing = False Then
      Me.Controls.Remove(vh)
      vh.Dispose()
    End If
    ' Assigning the WithEvents field detaches the Handles wiring from the old host and attaches it
    ' to the new one.
    vh = v

    With Me.vh
      .Dock = DockStyle.Fill
      .Visible = False
      Me.Controls.Add(Me.vh)
      ' Bringing a Fill-docked control to the front makes it dock last, so it takes only the space
      ' the menu leaves.
      .BringToFront()
    End With

    ' When a project is already open, as during a theme refresh, the new host is initialised and
    ' shown at once.
    If m_prj Is Nothing = False Then
      Me.vh.DblInitialiser(m_prj, hlp)
      Me.vh.Visible = True
    End If

  End Sub

  Private Sub DblInitCurrentProject(ByVal p As DblProjet, ByVal appinit As Boolean)
    With New Text.StringBuilder

      ' With multiple projects allowed, the title includes the project path. Otherwise it shows
      ' only the version. The evaluation text and, in dev mode, a shared marker are appended after
      ' that.
      If DblLicense.Current.AllowMultipleProjects Then
        .AppendFormat(My.Resources.mainFormTitle, Application.ProductVersion, p.Path)
      Else
        .AppendFormat(My.Resources.mainFormTitleNoProj, Application.ProductVersion)
      End If

      .Append(DblLicense.GetEvalText)


      If m_app.DevMode AndAlso p.ExclusiveMode = False Then
        .Append(" (shared)")
      End If

      Me.Text = .ToString()
    End With

    ' m_prj must be set before DblRestoreSettings, which exits when it is Nothing. The host must
    ' be initialised before the restore, because the restore calls into it.
    Me.m_prj = p
    Me.vh.DblInitialiser(p, hlp)
    DblRestoreSettings(appinit)
    Me.vh.Visible = True

    DblEnableMenu(True)

    With Me.refUpdateNotif
      .Visible = False

      ' Queued every time a project becomes current. The worker reads m_prj when it runs.
      Threading.ThreadPool.QueueUserWorkItem(AddressOf Me.DblCheckForRefUpdates)
    End With

  End Sub


  ''' <summary>
  ''' Returns False when the file is missing, the open or login yields Nothing, or an exclusive-open
  ''' error occurs in dev mode. Outside dev mode that error shows a warning and returns appinit. At
  ''' startup this makes DblInitProjects skip the default project.
  ''' </summary>
  Private Function DblOpenProject(ByVal path As String, ByVal appinit As Boolean) As Boolean
    Dim p As DblProjet
    Dim db As DblDbConnectInfo, _
      sqlLogin As DblProjectSqlLogin

    TCurrentCursor.SetWait()

    Try

      If IO.File.Exists(path) = False Then
        TMsgbox.Warn(My.Resources.fileNotFound, path)
        Return False
      End If

      db = DblDbConnectInfo.CreateFromFile(path)
      ' The mode comes from user settings, which Ctrl+F6 toggles in dev mode.
      db.ExclusiveMode = My.Settings.openExclusive

      ' The login dialog appears whenever a login is required, except at startup for auto-login
      ' databases. For example, AutoLogin at startup opens directly, while the same file opened
      ' from a menu shows the dialog.
      If db.RequiresLogin AndAlso (appinit = False OrElse Not db.AutoLogin) Then
        sqlLogin = New DblProjectSqlLogin
        Try
          p = sqlLogin.DblOpenProject(Me, Me.m_app, db)
        Finally
          ' The dialog is disposed even when opening throws.
          sqlLogin.Dispose()
        End Try
      Else
        p = Me.m_app.OpenProject(db)
      End If

      If p Is Nothing Then
        Return False
      End If

      DblInitCurrentProject(p, appinit)
      ' Rebuilt after the project becomes current, so that project is left out of the recent list.
      DblUpdateMruProjects()

      Return True

    Catch eex As DblDbOpenExclusiveException
      If Me.m_app.DevMode Then
        TLog.LogWrite(eex)
        Return False
      End If

      DblHandleOpenExclusiveException(eex, path)
      Return appinit

    Finally
      ' Resets the cursor on every exit, including the early returns and the exception path.
      TCurrentCursor.SetDefault()

    End Try

  End Function

  Private Function DblOpenProject(ByVal prj As DblProjet, ByVal appinit As Boolean) As Boolean
    TCurrentCursor.SetWait()
    Try
      DblInitCurrentProject(prj, appinit)
      DblUpdateMruProjects()
      Return True
    Finally
      TCurrentCursor.SetDefault()
    End Try
  End Function

  ''' <summary>
  ''' Any error is shown in the exception dialog, and no project is made current.
  ''' </summary>
  Private Sub DblOpenOrCreateDefaultProject()
    Try
      With m_app
        ' The order is <UserDir>\Prisarex.dbl, then Prisarex.dbla, then a new project created at the
        ' .dbl path.
        Dim basePath = IO.Path.Combine(.UserDir, "Prisarex")
        Dim path = basePath & ".dbl"
        Dim pathInit = basePath & ".dbla"
        Dim prj As DblProjet
        If IO.File.Exists(path) Then
          prj = .OpenProject(path)
        ElseIf IO.File.Exists(pathInit) Then
          prj = .OpenProject(pathInit)
        Else
          prj = .CreateProject(DblDbConnectInfo.CreateFromFile(path), False)
        End If
        Me.DblInitCurrentProject(prj, True)
      End With

    Catch ex As Exception
      DblExceptionDlg.DisplayException(ex)
    End Try
  End Sub

  Private Sub DblCloseCurrentProject()
    If Me.m_prj Is Nothing = False Then
      Me.m_prj.Dispose()
      Me.m_prj = Nothing
    End If
    Me.vh.Visible = False
  End Sub

  Private Sub DblHandleOpenExclusiveException(ByVal eex As DblDbOpenExclusiveException, ByVal path As String)
    TLog.LogWrite(eex)
    TMsgbox.Warn(My.Resources.prjOpenExclusiveEx, path)
  End Sub

  ''' <summary>
  ''' Cancels the close while the host is already closing, or when a modification is in progress and
  ''' the prompt returns False. Settings are saved only when the close goes ahead. The base call
  ''' comes last, so Closing handlers see the final Cancel value.
  ''' </summary>
  Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
    If Me.vh.DblState = DblViewState.Closing Then
      e.Cancel = True
    End If

    If Me.vh.DblState = DblViewState.ModifInProgress AndAlso vh.DblShowCancelChangesPrompt() = False Then
      e.Cancel = True
    End If

    If e.Cancel = False Then
      DblSaveSettings()
    End If

    MyBase.OnClosing(e)
  End Sub

  ''' <summary>
  ''' Besides toggling the two items, removes the current project's entry from the recent list by
  ''' comparing Tags case-insensitively.
  ''' </summary>
  Private Sub DblEnableMenu(ByVal e As Boolean)
    Me.mnuLoadFile.Enabled = e
    Me.mnuProjConfig.Enabled = e

    If Not Me.m_prj Is Nothing Then
      Dim lrupToRemove As New List(Of ToolStripMenuItem)
      Dim currprjPath As String = Me.m_prj.Path
      Dim item As ToolStripMenuItem
      For Each curSMI As ToolStripMenuItem In Me.mnuProjLru.DropDownItems
        If String.Compare(NStr(curSMI.Tag), currprjPath, True) = 0 Then
          lrupToRemove.Add(curSMI)
        End If
      Next

      For Each item In lrupToRemove
        Me.mnuProjLru.DropDownItems.Remove(item)

      Next

    End If

  End Sub

  Private Sub DblEnableMenu()
    With Me
      DblEnableMenu(Me.m_prj Is Nothing = False)
    End With
  End Sub

  ''' <summary>
  ''' Clears and rebuilds the recent list. A single-project license hides every project-related menu
  ''' and leaves the list empty. For example, list [A, B] with A open gives one item, B. List [A]
  ''' with A open gives no items, so the menu is hidden.
  ''' </summary>
  Private Sub DblUpdateMruProjects(ByVal lrup As IList(Of String))

    With Me.mnuProjLru.DropDownItems
      Dim current As String

      .Clear()

      If DblLicense.Current.AllowMultipleProjects = False Then
        Me.mnuProjCreate.Visible = False
        Me.mnuProjOpen.Visible = False
        Me.mnuProjLru.Visible = False
        Me.mnuLoadFileSep.Visible = False
        Exit Sub
      Else
        Me.mnuProjCreate.Visible = True
        Me.mnuProjOpen.Visible = True
        Me.mnuLoadFileSep.Visible = True
      End If

      If lrup Is Nothing OrElse lrup.Count = 0 Then
        Me.mnuProjLru.Visible = False
      Else
        If Me.m_prj Is Nothing = False Then
          current = Me.m_prj.Path
        Else
          current = String.Empty
        End If

        For Each s As String In lrup
          If String.Compare(s, current, True) = 0 Then
            Continue For
          End If

          Dim item As New ToolStripMenuItem
          item.Text = s
          item.Tag = s
          ' Each item carries its own handler. The items are discarded at the next Clear.
          AddHandler item.Click, AddressOf DblHandleLruClick
          .Add(item)
        Next


        Me.mnuProjLru.Visible = .Count > 0
      End If
    End With
  End Sub

  ''' <summary>
  ''' Passes Nothing when there is no app yet, which hides the recent menu.
  ''' </summary>
  Private Sub DblUpdateMruProjects()
    If Me.m_app Is Nothing Then
      DblUpdateMruProjects(Nothing)
    Else
      DblUpdateMruProjects(m_app.MruProjects)
    End If
  End Sub

  ''' <summary>
  ''' Window state and bounds are restored only at startup, because m_initBounds is applied only in
  ''' OnLoad. The view is restored on every call.
  ''' </summary>
  Private Sub DblRestoreSettings(ByVal appinit As Boolean)
    If m_prj Is Nothing Then
      Exit Sub
    End If

    Dim stracall As String
    Dim ss As DblSettings = m_prj.Settings

    If appinit Then
      Dim wstate = Me.WindowState
      wstate = CType(ss.GetInteger("main_wnd.window_state", wstate), FormWindowState)

      ' A saved minimized state is opened as Normal instead.
      If wstate = FormWindowState.Minimized Then
        wstate = FormWindowState.Normal
      End If

      Me.WindowState = wstate

      If wstate = FormWindowState.Normal Then
        Dim defaultBounds, bounds As Rectangle

        stracall = ss.GetString("main_wnd.bounds")

        If String.IsNullOrEmpty(stracall) = False Then
          ' Parsed with the Rectangle type converter and the invariant culture, which matches the
          ' string DblSaveSettings writes.
          bounds = CType(System.ComponentModel.TypeDescriptor.GetConverter(defaultBounds).ConvertFromInvariantString(stracall), Rectangle)
          ' Tests a 50×50 square at the saved top-left corner. b = a only when the whole square
          ' lies inside the primary working area. For example, with area width 1920 and X = 1900,
          ' the intersection is 20 wide, so the window is maximized.
          Dim a = New Rectangle(bounds.X, bounds.Y, 50, 50)
          Dim b = a
          ' verifier si le recrangle coincide au moins un peu avec l'écran courant
          With b
            .Intersect(Screen.PrimaryScreen.WorkingArea)

            If b = a Then
              ' bounds.Location est visible
              Me.StartPosition = FormStartPosition.Manual
              m_initBounds = bounds
            Else
              ' sinon, maximiser par défaut
              Me.WindowState = FormWindowState.Maximized
            End If

          End With

        End If
      End If

    End If
    vh.DblRestoreSettings()

    stracall = ss.GetString("main_wnd.view_id")

    ' With no saved view id, the host's default view is opened. Both cases replace whatever view
    ' is showing.
    If String.IsNullOrEmpty(stracall) Then
      vh.DblOpenDefaultView(DblViewOpenMode.Replace)
    Else
      vh.DblOpenView(stracall, DblViewOpenMode.Replace)
    End If

    ss = Nothing
  End Sub

  Private Sub DblSaveSettings()
    If Me.m_prj Is Nothing Then
      Exit Sub
    End If
    With Me.m_prj
      If Me.vh Is Nothing = False Then
        ' The host saves its own settings before the window values are written.
        vh.DblSaveSettings()
      End If

      With .Settings
        .Set("main_wnd.window_state", Me.WindowState)
        ' When the window is maximized, these are the maximized bounds. Restore reads bounds only
        ' when the saved state is Normal.
        Dim o As Object = Me.Bounds
        .Set("main_wnd.bounds", System.ComponentModel.TypeDescriptor.GetConverter(o).ConvertToInvariantString(o))
        .Set("main_wnd.view_id", If(Me.vh Is Nothing, Nothing, Me.vh.DblCurrentViewId))
        .Save(True)

      End With

    End With
  End Sub

  Private Sub DblSélectionnerEtOuvrirProjet()
    Dim fichier As String = DblProjetCreateFrm.DblSélectionnerProjet(m_app)

    If String.IsNullOrEmpty(fichier) = False Then
      Try
        DblOpenProject(fichier, False)
      Catch ex As Exception
        DblExceptionDlg.DisplayException(ex)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' The file loader view is appended, whereas project views open in Replace mode.
  ''' </summary>
  Private Sub DblChargerFichier()
    Dim vdbl As New DblViewDescr(GetType(DblFileLoaderView))

    Me.vh.DblOpenView(vdbl, DblViewOpenMode.Append)

  End Sub

  Private Sub DblHandleStateChanged()
    Dim enableMnu As Boolean

    ' Every command menu is usable only while the host is Ready. Any other state disables them
    ' all.
    enableMnu = Me.vh.DblState = DblViewState.Ready

    Me.mnuLoadFile.Enabled = enableMnu
    Me.mnuProjConfig.Enabled = enableMnu
    Me.mnuProjLru.Enabled = enableMnu
    Me.mnuProjCreate.Enabled = enableMnu
    Me.mnuProjOpen.Enabled = enableMnu
    Me.mnuDvpt.Enabled = enableMnu
    Me.mnuCheckForUpdates.Enabled = enableMnu
    Me.mnuActivation.Enabled = enableMnu
    Me.appUpdateNotif.Enabled = enableMnu
    Me.refUpdateNotif.Enabled = enableMnu
  End Sub

  ''' <summary>
  ''' The exclusive-mode toggle is honoured only in dev mode. Nothing happens unless the host is
  ''' Ready. Settings are saved first so the rebuilt host can restore them.
  ''' </summary>
  Private Sub DblRefresh(ByVal toggleExclusiveMode As Boolean)
    Dim curprj As String = Nothing

    toggleExclusiveMode = (m_app.DevMode AndAlso toggleExclusiveMode)

    If Not Me.vh Is Nothing AndAlso Me.vh.DblState <> DblViewState.Ready Then
      Exit Sub
    End If
    DblSaveSettings()

    ' Only the path is kept. The project is disposed so it can be reopened under the other mode.
    If toggleExclusiveMode Then
      curprj = m_prj.Path
      m_prj.Dispose()
      m_prj = Nothing
    End If

    DblApp.SetCurrentTheme()
    DblTheme.SetDefaultStyle(Me, Me.mnu)

    ' Builds a fresh host and disables the menus. Reopening or reinitialising the project below
    ' enables them again.
    DblInitForm()

    If toggleExclusiveMode Then
      My.MySettings.Default.openExclusive = Not My.MySettings.Default.openExclusive

      If My.Settings.openExclusive Then
        Threading.Thread.Sleep(3000)
      End If

      DblOpenProject(curprj, False)
      ' Saved after the reopen attempt, so the flipped mode persists.
      My.MySettings.Default.Save()
    ElseIf Me.m_prj Is Nothing = False Then
      ' Without a toggle, the same project is re-initialised on the new host.
      DblInitCurrentProject(Me.m_prj, False)
    End If

    DblSetDefaultStyle(True)
    Me.Refresh()
    Me.Focus()
  End Sub

  Private Sub DblRefresh()
    DblRefresh(False)
  End Sub

  Private Sub DblShowProjConfig()
    Dim dlg As New DblProjetConfigDlg

    dlg.DblShowDialog(Me.m_prj, Me)

    If dlg.DialogResult = System.Windows.Forms.DialogResult.OK Then
    End If
    dlg.Dispose()

  End Sub

  Private Sub DblDebugShowControlLayout()
    Dim sb As New System.Text.StringBuilder

    DblDebugShowControlLayout(Me, sb, 0)

    TMessageWDetailsDlg.ShowMessage(String.Empty, _
                                    MessageBoxIcon.Information, _
                                    sb.ToString, True)

  End Sub

  ''' <summary>
  ''' Writes one line per control, indented two spaces per nesting level, then recurses into the
  ''' children. For example, a control two levels down starts with four spaces. Panels also report
  ''' AutoSize.
  ''' </summary>
  Private Sub DblDebugShowControlLayout(ByVal c As Control, ByVal b As Text.StringBuilder, ByVal level As Int32)
    Dim ctl As Control

    If b.Length > 0 Then
      b.AppendLine()
    End If

    If level > 0 Then b.Append(" "c, 2 * level)

    b.AppendFormat("{0}, {1}, bounds={2}, margin={3}, padding={4}", c.GetType.Name, c.Name, c.Bounds, c.Margin, c.Padding)
    b.AppendFormat(", maxsize={0}, minsize={1}", c.MaximumSize, c.MinimumSize)
    If TypeOf (c) Is Panel Then
      b.AppendFormat(", autosize={0}", DirectCast(c, Panel).AutoSize)
    End If
    level += 1
    For Each ctl In c.Controls
      DblDebugShowControlLayout(ctl, b, level)
    Next
  End Sub

  ''' <summary>
  ''' Runs on a thread-pool thread. All exceptions are logged here, because an unhandled exception
  ''' on a pool thread ends the process.
  ''' </summary>
  Private Sub DblCheckForAppUpdates(ByVal state As Object)
    Try
      Dim du As New DblUpdater(Me.m_app)

      Me.m_AppUpdateAvailable = Not du.VérifierVersionCourante

      If Not Me.m_AppUpdateAvailable Then Exit Sub

      Dim utext = String.Format(My.Resources.updaterNotification, du.VersionRef.ToString)

      ' Invoke runs the notification on the UI thread that owns the control.
      Me.Invoke(New DblShowUpdateNotificationDelegate(AddressOf DblShowUpdateNotification), _
                appUpdateNotif, _
                utext)

    Catch ex As Exception
      TLog.LogWrite(ex)
    End Try

    Return
  End Sub

  Private Delegate Sub DblShowUpdateNotificationDelegate(ByVal n As DblAppUpdateNotifCtl, ByVal utext As String)

  Private Sub DblShowUpdateNotification(ByVal n As DblAppUpdateNotifCtl, ByVal utext As String)
    n.DblShowNotification(utext)
  End Sub

  Private Sub DblCheckForRefUpdates(ByVal state As Object)
    Dim vref As Int32

    ' The worker exits when no project is current.
    If m_prj Is Nothing Then Exit Sub
    Try

      ' Called with False here. DblUpdateRefVilles calls it with True when the user requests the
      ' update. vref receives the version number shown in the message.
      If DblVilleRef.CheckForUpdate(m_prj, False, vref) = False Then
        Exit Sub
      End If

      Dim utext = String.Format(My.Resources.updaterRefNotification, vref)

      Me.Invoke(New DblShowUpdateNotificationDelegate(AddressOf DblShowUpdateNotification), _
                Me.refUpdateNotif, _
                utext)


    Catch ex As Exception
      TLog.LogWrite(ex)
    End Try
  End Sub

  Private Sub DblUpdateRefVilles()
    TCurrentCursor.SetWait()
    Try
      Dim newverne As Int32
      ' Hides the notification, runs the update, then rebuilds the view so the refreshed data is
      ' shown before the confirmation.
      Me.refUpdateNotif.Visible = False
      Call DblVilleRef.CheckForUpdate(Me.m_prj, True, newverne)
      DblRefresh()
      TMsgbox.Info(My.Resources.refUpdated)
    Catch ex As Exception
      DblExceptionDlg.DisplayException(ex)
    Finally
      TCurrentCursor.SetDefault()
    End Try
  End Sub

  Private Sub mnuNouveauProjet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProjCreate.Click
    Dim dlg As New DblProjetCreateFrm

    If dlg.DblAfficherDlgCréation(Me, m_app) Then
      ' The project created by the dialog is read back from the application object.
      DblInitCurrentProject(m_app.Projet, False)
    End If

  End Sub

  Private Sub mnuOuvrirProjet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProjOpen.Click
    DblSélectionnerEtOuvrirProjet()
  End Sub

  Private Sub DblHandleLruClick(ByVal sender As Object, ByVal e As System.EventArgs)
    ' Each recent item's Tag holds its project path, set in DblUpdateMruProjects.
    Dim prj = NStr(DirectCast(sender, ToolStripMenuItem).Tag)
    DblOpenProject(prj, False)
  End Sub

  Private Sub mnuLoadFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLoadFile.Click
    DblChargerFichier()
  End Sub

  Private Sub mnuQuitter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuQuit.Click
    Me.Close()
  End Sub

  Private Sub mnuApropos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
    Dim dlg As New DblAboutDlg
    dlg.DblShowDialog(Me, True)
  End Sub

  Private Sub mnuEula_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuEula.Click
    Dim dlg As New DblAboutDlg

    dlg.DblShowDialog(Me, False)

  End Sub

  Private Sub mnuCheckForUpdates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCheckForUpdates.Click, appUpdateNotif.DblUpdateRequested
    ' Also raised by the update notification. It passes True only when the background check found
    ' a newer version. Nothing or False passes False.
    DblUpdaterDlg.DblInitierMiseàJour(m_app, Me, CBool(If(Not Me.m_AppUpdateAvailable Is Nothing AndAlso Me.m_AppUpdateAvailable, 1, 0)))
  End Sub

  Private Sub mnuProjConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProjConfig.Click
    DblShowProjConfig()
  End Sub

  Private Sub mnuActivation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuActivation.Click
    With New DblActivationDlg
      Call .DblShowActivationDlg(Me)
      .Dispose()
    End With
  End Sub

  Private Sub mnuOpenHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuOpenHelp.Click
    If vh Is Nothing Then
      Exit Sub
    End If

    vh.DblShowHelp()
  End Sub

  Private Sub mnuDvptConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDvptConfig.Click
    DblDvptConfig.ShowConfigDialog(Me)
  End Sub

  Private Sub mnuDvptThemes_DropDownItemClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ToolStripItemClickedEventArgs) Handles mnuDvptThemes.DropDownItemClicked
    DblSetCurrentTheme(e.ClickedItem)
  End Sub

  Private Sub mnuSupportRpt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSupportRpt.Click
    DblExceptionDlg.DisplayException(Nothing)
  End Sub

  Private Sub mnuWindowsExplDub_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWindowsExplDub.Click
    tgWindowsForms.shlOpenFile(DblApp.Current.UserDir)
  End Sub

  Private Sub mnuWindowsExplLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWindowsExplLogs.Click
    tgWindowsForms.shlOpenFile(trig.TLog.DefaultDirectory)
  End Sub

  Private Sub mnuWindowsExplSamples_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWindowsExplSamples.Click
    ' Opens the samples subfolder of the user directory.
    tgWindowsForms.shlOpenFile(IO.Path.Combine(DblApp.Current.UserDir, "Exemples"))
  End Sub

  Private Sub mnuHelpTutorial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpTutorial.Click
    tgWindowsForms.shlOpenFile("http://logiciel.example/category/tutoriels/")
  End Sub

  Private Sub mnuWebsiteHome_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWebsiteHome.Click
    tgWindowsForms.shlOpenFile("http://logiciel.example/")
  End Sub

  Private Sub mnuWebsiteUpdates_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuWebsiteUpdates.Click
    tgWindowsForms.shlOpenFile("http://logiciel.example/category/mises-a-jour/")
  End Sub

  Private Sub vh_DblStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles vh.DblStateChanged
    DblHandleStateChanged()
  End Sub

  Private Sub m_app_ProjectsHistoryChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_app.ProjectsHistoryChanged
    DblUpdateMruProjects()
  End Sub

  Private Sub refUpdateNotif_DblUpdateRequested(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles refUpdateNotif.DblUpdateRequested
    DblUpdateRefVilles()
  End Sub


  ''' <summary>
  ''' F5 refreshes. Ctrl+F6 toggles exclusive mode and Ctrl+F11 dumps the control layout, both only
  ''' in dev mode.
  ''' </summary>
  Private Sub DblMainForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    Select Case e.KeyCode
      Case Keys.F5
        DblRefresh()
      Case Keys.F6
        If e.Control AndAlso Not m_app Is Nothing AndAlso m_app.DevMode() Then
          DblRefresh(True)
        End If
      Case Keys.F11
        If e.Control AndAlso m_app.DevMode Then
          DblDebugShowControlLayout()
        End If
    End Select
  End Sub


End Class
