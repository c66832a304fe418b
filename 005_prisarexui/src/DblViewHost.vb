''' <summary>
''' Base class for controls hosting views.
''' </summary>
Partial Public Class DblViewHost
    Inherits UserControl

    Public Event DblCurrentViewChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DblStateChanged(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' The handler's signature for marshalling file events through Invoke, since EventHandler
    ''' cannot bind a method taking DblDatafileEventArgs.
    ''' </summary>
    Private Delegate Sub DblFileChangedHandler(ByVal sender As Object, ByVal e As DblDatafileEventArgs)
    Private m_rm As System.Resources.ResourceManager
    Private m_hlp As HelpProvider
    Protected m_cnt As Control
    Protected WithEvents m_currentView As DblView
    Protected WithEvents m_prj As DblProjet
    Protected m_currentViewDescr As prisarex.ui.DblViewDescr

    ''' <summary>
    ''' Initialisation of a DblViewHost component
    ''' </summary>
    ''' <param name="prj">Project</param>
    ''' <param name="hp">HelpProvider</param>
    Public Sub DblInitialiser(ByVal prj As DblProjet, ByVal hp As HelpProvider)
        ' The previous view is closed before the project is replaced, so it never outlives its
        ' project. This also clears the form's default buttons and raises DblStateChanged.
        DblCloseCurrentView()
        m_hlp = hp
        ' Because m_prj is WithEvents, this assignment moves the project event handlers from
        ' the old project to the new one.
        m_prj = prj
        DblTheme.Current.GetStyle("/ViewHost").SetControlStyle(Me, False)
        ' The override runs after m_prj and m_hlp are set, so it can rely on both.
        DblInitialiser()
    End Sub

    ''' <summary>
    ''' Create a new view host
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' Menu texts are looked up here first, before My.Resources.
        m_rm = New System.Resources.ResourceManager("prisarex.Resources", Me.GetType().Assembly)
    End Sub

    ''' <summary>
    ''' Initialize the Control (empty by default call from DblIntialiser)
    ''' </summary>
    Protected Overridable Sub DblInitialiser()
        'Protected section for initialization called from DblInitialization
        'if necessary uses m_prj that provides the project to use.
    End Sub

    Protected Overridable Sub DblActualiser()
        ' The identifier is captured before reinitialising, because an override may close the
        ' view and clear the descriptor.
        Dim sCurrentView As String
        sCurrentView = DblCurrentViewId

        ' Reinitialise the host
        DblInitialiser()

        ' Reopen same view
        If Not String.IsNullOrEmpty(sCurrentView) AndAlso DblOpenView(sCurrentView, DblViewOpenMode.Application) Then
            ' Falls through to the default view when nothing was open or the same view could
            ' not be reopened.
            Return
        End If

        ' If not, open default view
        DblOpenDefaultView(DblViewOpenMode.Application)
    End Sub

    ''' <summary>
    ''' Called on project rename; does nothing unless overridden.
    ''' </summary>
    Protected Overridable Sub DblActualiserNomProjet()
    End Sub

    ''' <summary>
    ''' Handle a file change event
    ''' </summary>
    ''' <param name="f">File modified</param>
    Protected Overridable Sub DblActualiserFichier(ByVal f As DblDatafile)
        ' By default do nothing
    End Sub

    ''' <summary>
    ''' Find the menu text of this view
    ''' </summary>
    ''' <param name="viewType">Type of view</param>
    ''' <returns>Menu text</returns>
    Protected Function DblGetMenuText(ByVal viewType As Type) As String

        ' Get the key from the type
        Dim resKey As String = viewType.Name

        ' Both affixes are removed without regard to case, e.g. "DblSearchView" gives "Search"
        ' and then "menu_Search". A type named "DblView" gives "menu_".
        If resKey.StartsWith("Dbl", StringComparison.CurrentCultureIgnoreCase) Then
            resKey = resKey.Substring("Dbl".Length)
        End If

        If resKey.EndsWith("View", StringComparison.CurrentCultureIgnoreCase) Then
            resKey = resKey.Substring(0, resKey.Length - "View".Length)
        End If

        resKey = String.Format("menu_{0}", resKey)

        ' Get the corresponding text; default to the key if not found
        Dim strRes As String = m_rm.GetString(resKey)

        ' Lookup order is this assembly's "prisarex.Resources", then My.Resources, then the key
        ' itself, so the result is never empty.
        If String.IsNullOrEmpty(strRes) Then
            strRes = My.Resources.ResourceManager.GetString(resKey)
        End If

        ' Result
        If String.IsNullOrEmpty(strRes) Then
            strRes = resKey
        End If

        Return strRes

    End Function

    ''' <summary>
    ''' Find the menu text of this view
    ''' </summary>
    ''' <param name="viewDescr">View descriptor</param>
    ''' <returns>Menu text</returns>
    Protected Function DblGetMenuText(ByVal viewDescr As DblViewDescr) As String

        Dim descr As String = viewDescr.Text

        ' An empty or missing descriptor text falls back to the text derived from the type
        ' name.
        If String.IsNullOrEmpty(descr) Then
            descr = DblGetMenuText(viewDescr.ViewType)
        End If

        Return descr
    End Function


    ''' <summary>
    ''' Default Show an exception - could be overridden to provide more tuned handling
    ''' </summary>
    ''' <param name="ex">Exception to handle</param>
    Protected Overridable Sub DblHandleException(ByVal ex As System.Exception)
        ' Only logs the exception; nothing is shown to the user unless an override does so.
        trig.TLog.LogWrite(ex)
    End Sub

    ''' <summary>
    ''' Get current view of this host
    ''' </summary>
    ''' <returns>Current view or Nothing if there is no current view</returns>
    Public ReadOnly Property DblCurrentView() As DblView
        Get
            Return Me.m_currentView
        End Get
    End Property

    ''' <summary>
    ''' Get current view's identifier of this host
    ''' </summary>
    ''' <returns>Current view's identifier or Nothing if there is no current view</returns>
    Public ReadOnly Property DblCurrentViewId() As String
        Get
            If Me.m_currentViewDescr Is Nothing Then
                Return Nothing
            End If
            Return Me.m_currentViewDescr.ID
        End Get
    End Property

    ''' <summary>
    ''' Get this control's state
    ''' </summary>
    ''' <returns>State of the current view, or Normal if there is no current view</returns>
    Public ReadOnly Property DblState() As DblViewState
        Get
            If m_currentView Is Nothing Then
                Return DblViewState.Normal
            End If

            Return m_currentView.DblState
        End Get
    End Property

    ''' <summary>
    ''' Open a specific view
    ''' </summary>
    ''' <param name="descr">View descriptor</param>
    ''' <param name="mode">Open mode</param>
    Public Overridable Sub DblOpenView(ByVal descr As DblViewDescr, ByVal mode As DblViewOpenMode)
        ' Any failure while opening goes to DblHandleException instead of reaching the caller.
        ' m_cnt and m_hlp must already be set.
        Try
            Dim newView As DblView = descr.CreateView

            ' The view is parented while hidden, so it is not shown half built during
            ' initialisation.
            newView.Visible = False
            m_cnt.Controls.Add(newView)

            ' The host is attached before DblInitialiser, so the view can reach it while
            ' initialising.
            newView.DblSetHost(Me)

            ' On refusal the new view is discarded, and the current view, descriptor and help
            ' stay as they were, with no events raised.
            If Not newView.DblInitialiser(m_prj, descr.File, mode) Then
                m_cnt.Controls.Remove(newView)
                newView.Dispose()
                Return
            End If

            Dim oldView As DblView = m_currentView

            If (oldView IsNot Nothing) Then
                ' Hide the old view
                oldView.Visible = False
            End If

            ' Layout and style are applied while the view is still hidden, then it is shown on
            ' top of the old one.
            newView.Dock = DockStyle.Fill
            DblSetViewStyle(newView)
            newView.Visible = True
            newView.BringToFront()

            ' The current view is switched before the old one is torn down.
            Me.m_currentViewDescr = descr
            Me.m_currentView = newView

            ' Destroy the old view
            If (oldView IsNot Nothing) Then
                ' Settings are saved unless the old view's file was deleted.
                If (oldView.DblCurrentFile Is Nothing OrElse Not oldView.DblCurrentFile.Deleted) Then _
                    oldView.DblSaveSettings()
                ' The view decides when it is finished; DblDisposeHandler then detaches and
                ' disposes it.
                oldView.DblDispose(AddressOf DblDisposeHandler)
            End If

            Dim helpTopic As String
            If m_currentView Is Nothing Then
                helpTopic = Nothing
            Else
                helpTopic = m_currentView.DblHelpTopic
            End If

            ' With no topic, help opens on the table of contents; otherwise topic "search"
            ' gives keyword "views/search.html".
            If helpTopic Is Nothing Then
                m_hlp.SetHelpNavigator(ParentForm, HelpNavigator.TableOfContents)
            Else
                m_hlp.SetHelpNavigator(ParentForm, HelpNavigator.Topic)
                m_hlp.SetHelpKeyword(ParentForm, String.Format("views/{0}.html", helpTopic))
            End If

            ' Both events are raised after the switch, so handlers see the new view and its
            ' state.
            OnDblCurrentViewChanged(EventArgs.Empty)
            DblHandleViewStateChange()
        Catch ex As Exception
            DblHandleException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Open a view from its identifier
    ''' </summary>
    ''' <param name="id">View identifier (<see cref="DblViewDescr.ID"/>)</param>
    ''' <param name="mode">Open mode</param>
    ''' <returns>True if the view was found; the base host knows no view by identifier</returns>
    Public Overridable Function DblOpenView(ByVal id As String, ByVal mode As DblViewOpenMode) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Open the default view of the host; the base host has none
    ''' </summary>
    ''' <param name="mode">Open mode</param>
    Public Overridable Sub DblOpenDefaultView(ByVal mode As DblViewOpenMode)
    End Sub

    Private Sub DblDisposeHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The sender must be a DblView, or DirectCast throws.
        Dim v As DblView = DirectCast(sender, DblView)
        ' The view may already have been detached.
        If (v.Parent IsNot Nothing) Then
            v.Parent.Controls.Remove(v)
        End If

        v.Dispose()
    End Sub

    ''' <summary>
    ''' Close the current view if any and set current view to Nothing
    ''' </summary>
    Protected Sub DblCloseCurrentView()
        ' Unlike DblOpenView, this disposes at once and does not save the view's settings.
        If (Me.m_currentView IsNot Nothing) Then
            Me.m_cnt.Controls.Remove(Me.m_currentView)
            Me.m_currentView.Dispose()
            Me.m_currentView = Nothing
        End If

        Me.m_currentViewDescr = Nothing

        ' The form keeps no accept or cancel button pointing into the closed view.
        If (Me.ParentForm IsNot Nothing) Then
            Me.ParentForm.AcceptButton = Nothing
            Me.ParentForm.CancelButton = Nothing
        End If

        ' Raised even when no view was open.
        DblHandleViewStateChange()
    End Sub

#Region "Events"
    ''' <summary>
    ''' Raise the <see cref="DblCurrentViewChanged"/> event
    ''' </summary>
    ''' <param name="e"></param>
    Protected Overridable Sub OnDblCurrentViewChanged(ByVal e As EventArgs)
        RaiseEvent DblCurrentViewChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Raise the <see cref="DblStateChanged"/> event. This function should be called whenever the value returned by <see cref="DblState"/> may have changed
    ''' </summary>
    Public Overridable Sub DblHandleViewStateChange()
        RaiseEvent DblStateChanged(Me, EventArgs.Empty)
    End Sub

#End Region

    ''' <summary>
    ''' Sets view style before initialization
    ''' </summary>
    ''' <param name="view">View to set</param>
    Protected Overridable Sub DblSetViewStyle(ByVal view As DblView)
        ' The base "/View" style is always applied; a view-specific style is layered over it
        ' only if the theme returns something other than its default.
        Dim style As DblTheme.Style = DblTheme.Current.GetStyle("/View")
        style.SetControlStyle(view, True)

        style = DblTheme.Current.GetStyle(view.DblStyleId)
        If style IsNot DblTheme.Current.[Default] Then
            style.SetControlStyle(view, True)
        End If

    End Sub

    ''' <summary>
    ''' Restore saved settings, if any
    ''' </summary>
    Public Overridable Sub DblRestoreSettings()
    End Sub

    ''' <summary>
    ''' Save settings to be restored on next initialisation
    ''' </summary>
    Public Overridable Sub DblSaveSettings()
        ' Does nothing when no view is open.
        Dim v As DblView = DblCurrentView
        If (v IsNot Nothing) Then
            v.DblSaveSettings()
        End If
    End Sub

    ''' <summary>
    ''' Shows a "Cancel changes" prompt if there are unsaved changes and gives the user the choice of canceling those changes
    ''' </summary>
    ''' <returns>True if there was no unsaved change or if the changes were cancelled through the prompt, False if changes have not been cancelled and their saving should be handled by the caller</returns>
    Public Overridable Function DblShowCancelChangesPrompt() As Boolean
        If (m_currentView Is Nothing) Then
            Return True
        End If

        Dim dr As DialogResult = m_currentView.DblShowCancelChangesPrompt()

        Select Case dr
            ' When the view returns None, the generic quit confirmation decides the result.
            Case DialogResult.None
                Return trig.windows.TMsgbox.WarnOkCancel2(My.Resources.QuitConfirmationPrompt)

            Case DialogResult.OK, DialogResult.Yes
                Return True

            ' Cancel, No and any other answer keep the changes for the caller to handle.
            Case Else
                Return False
        End Select
    End Function


    ''' <summary>
    ''' Show the help for the current view
    ''' </summary>
    Public Sub DblShowHelp()
        ' Does nothing until a help provider has been supplied through DblInitialiser.
        If (m_hlp Is Nothing) Then
            Return
        End If

        Dim ctrl As Control = ParentForm

        ' Uses the keyword that DblOpenView set on the parent form.
        Help.ShowHelp(ctrl, m_hlp.HelpNamespace, m_hlp.GetHelpKeyword(ctrl))
    End Sub

    Private Sub m_prj_DblProjectChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_prj.DblProjectChanged
        ' Project events may arrive on another thread; Invoke reruns this handler on the UI
        ' thread and waits until it has finished.
        If InvokeRequired Then
            Invoke(New EventHandler(AddressOf m_prj_DblProjectChanged), sender, e)
            Return
        End If

        DblActualiser()
    End Sub

    Private Sub m_prj_DblNameChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_prj.DblNameChanged
        If InvokeRequired Then
            Invoke(New EventHandler(AddressOf m_prj_DblNameChanged), sender, e)
            Return
        End If

        DblActualiserNomProjet()
    End Sub

    Private Sub m_prj_DblFileChanged(ByVal sender As Object, ByVal e As DblDatafileEventArgs) Handles m_prj.DblFileChanged
        If InvokeRequired Then
            Invoke(New DblFileChangedHandler(AddressOf m_prj_DblFileChanged), sender, e)
            Return
        End If

        DblActualiserFichier(e.File)
    End Sub
End Class
