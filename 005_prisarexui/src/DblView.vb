#Region " Imports "

Imports System.ComponentModel
Imports System.Text.RegularExpressions

#End Region

''' <summary>
''' Vue de base conçue pour les interfaces d'entrée et d'édition 
''' </summary>
Public Partial Class DblView
    Inherits UserControl

#Region " Events "

    ''' <summary>
    ''' Gestionnaire de la transition d'état
    ''' </summary>
    ''' <param name="sender">Source de l'événement</param>
    ''' <param name="e">Arguments associés à l'événement</param>
    Public Delegate Sub DblStateChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Transition d'état
    ''' </summary>
    Public Event DblStateChanged As DblStateChangedEventHandler

#End Region

#Region " Constants "

    ''' <summary>
    ''' Appended to DblViewId to build the resource key of the inline help. For a class named
    ''' DblCustomerView the key is "Customer_ihelp".
    ''' </summary>
    Private Const DblInlineHelpResSuffix As String = "_ihelp"

#End Region

#Region " Fields "

    ''' <summary>
    ''' Les paramètres d'aide inline de la vue
    ''' </summary>
    Protected m_helpSettings As New DblViewHelpSettings(Me)

    ''' <summary>
    ''' Instance LS qui héberge cette vue
    ''' </summary>
    Protected m_host As DblViewHost

    ''' <summary>
    ''' Projet courant
    ''' </summary>
    Protected m_prj As DblProjet

    ''' <summary>
    ''' Fichier DB auquel la vue est rattachée
    ''' </summary>
    Protected m_file As DblDatafile

    ''' <summary>
    ''' Mode d'ouverture
    ''' </summary>
    Protected m_openMode As DblViewOpenMode

    ''' <summary>
    ''' Commandes
    ''' </summary>
    Protected m_commands As DblCommandsCtl

    ''' <summary>
    ''' Etat de la vue
    ''' </summary>
    Private m_state As DblViewState = DblViewState.Normal

    ''' <summary>
    ''' True si la vue est initialisée
    ''' </summary>
    Private m_init As Boolean

    ''' <summary>
    ''' Identifiant de la vue
    ''' </summary>
    ''' <remarks>Utile car la méthode GetType tourne en interne dans une boucle serrée et c'est gourmand.</remarks>
    Private m_id As String

    ''' <summary>
    ''' Contrôles désactivés par le traitement de fond
    ''' </summary>
    Private m_disclst As New List(Of Control)

    ''' <summary>
    ''' Contrôle d'affichage de la progression et de contrôle des traitements de fond
    ''' </summary>
    Private WithEvents m_progctl As DblProgressCtl

    ''' <summary>
    ''' Helper des tâches de type DblWorker
    ''' </summary>
    Private WithEvents m_wrkhlp As DblWorkerHelper

    ''' <summary>
    ''' Le nom de la référence vers la ressource d'aide
    ''' </summary>
    Private m_helpFileName As String

    ''' <summary>
    ''' L'aide textuelle de la vue
    ''' </summary>
    Private m_inlineHelp As String

    ''' <summary>
    ''' Expression régulière qui récupère le ViewId
    ''' </summary>
    Private Shared ViewIdRegex As New Regex("^Dbl(.+)View$", RegexOptions.Singleline)

#End Region

#Region " Link "

    ''' <summary>
    ''' Etablir le lien entre la vue et l'hôte
    ''' </summary>
    ''' <param name="host">Instance LS qui héberge cette vue</param>
    Friend Sub DblSetHost(ByVal host As DblViewHost)
        ' The host is only stored here. DblOpenView uses it without a null check, so
        ' DblSetHost must run before a subclass opens another view.
        m_host = host
    End Sub

    ''' <summary>
    ''' Récupérer l'hôte de la vue
    ''' </summary>
    Friend ReadOnly Property DblViewHost() As DblViewHost
        Get
            Return m_host
        End Get
    End Property

#End Region

#Region " Basic info "

    ''' <summary>
    ''' Gestionnaire de ressources
    ''' </summary>
    Protected Overridable ReadOnly Property ResourceManager() As Resources.ResourceManager
        Get
            ' Once DblInitialiser has set a project, resources come from the project. Before
            ' that, or with no project, the library's own resources are used, so lookups made
            ' before initialisation read a different set.
            If m_prj IsNot Nothing Then
                Return m_prj.Ctrl.ResourceManager
            Else
                Return My.Resources.ResourceManager
            End If
        End Get
    End Property

    ''' <summary>
    ''' Récupérer une ressource de type string
    ''' </summary>
    ''' <param name="name">Le nom de la ressource</param>
    Public Overridable Function DblGetResourceString(ByVal name As String) As String
        ' ResourceManager.GetString returns Nothing for an unknown key, and DblInlineHelp
        ' relies on that.
        Return ResourceManager.GetString(name)
    End Function

    ''' <summary>
    ''' Identifiant de la vue
    ''' </summary>
    Public Overridable ReadOnly Property DblViewId() As String
        Get
            ' Computed once and cached, because the runtime type of an instance never changes.
            If m_id Is Nothing Then
                Dim classname As String = Me.GetType.Name
                ' Only names of the form "Dbl…View" are shortened. DblCustomerView gives
                ' "Customer". CustomerEditor is kept whole. DblView itself is also kept whole,
                ' because the pattern needs at least one character between the prefix and the
                ' suffix.
                Dim m As Match = ViewIdRegex.Match(classname)
                If m.Success Then
                    classname = m.Groups(1).Value
                End If
                m_id = classname
            End If
            Return m_id
        End Get
    End Property

    ''' <summary>
    ''' Style
    ''' </summary>
    <Category("Prisarex")> _
    Public ReadOnly Property DblStyleId() As String
        Get
            ' Unlike DblViewId, this uses the full type name with a leading slash, e.g.
            ' "/DblCustomerView", and it is not cached.
            Return "/" & Me.GetType.Name
        End Get
    End Property

    ''' <summary>
    ''' Etat de la vue
    ''' </summary>
    <Category("Prisarex")> _
    Public ReadOnly Property DblState() As DblViewState
        Get
            Return m_state
        End Get
    End Property

    ''' <summary>
    ''' Le fichier courant
    ''' </summary>
    <Category("Prisarex")> _
    Public ReadOnly Property DblCurrentFile() As DblDatafile
        Get
            Return m_file
        End Get
    End Property

    ''' <summary>
    ''' Un traitement est en cours ?
    ''' </summary>
    <Category("Prisarex")> _
    Public ReadOnly Property DblTraitementEnCours() As Boolean
        Get
            Return bgw.IsBusy
        End Get
    End Property

#End Region

#Region " Help "

    ''' <summary>
    ''' Le nom de la ressource d'aide
    ''' </summary>
    ''' <remarks>CHM</remarks>
    <Category("Prisarex"), Browsable(False)> _
    Public Overridable ReadOnly Property DblHelpFileName() As String
        Get
            ' Defaults to DblViewId and is cached on first read. DblHelpTopic returns the same
            ' value unless it is overridden.
            If m_helpFileName Is Nothing Then
                m_helpFileName = DblViewId
            End If
            Return m_helpFileName
        End Get
    End Property

    ''' <summary>
    ''' La rubrique d'aide associée à la vue
    ''' </summary>
    ''' <remarks>CHM</remarks>
    <Category("Prisarex"), Browsable(False)> _
    Public Overridable ReadOnly Property DblHelpTopic() As String
        Get
            Return DblHelpFileName
        End Get
    End Property

    ''' <summary>
    ''' Récupérer l'aide inline de la vue
    ''' </summary>
    ''' <remarks>Le texte à afficher avec la forme DblInlineHelpCtl.FormatInlineHelp</remarks>
    <Category("Prisarex"), Browsable(False)> _
    Public Overridable ReadOnly Property DblInlineHelp() As String
        Get

            ' Texte défini dans les paramètres d'aide
            If Not String.IsNullOrEmpty(m_helpSettings.HelpText) Then
                ' Text set in the help settings takes precedence and is not cached, so a
                ' change made at run time is seen on the next read.
                Return m_helpSettings.HelpText
            End If

            ' Texte défini dans la ressource
            If m_inlineHelp Is Nothing Then
                ' For DblCustomerView the key is "Customer_ihelp".
                Dim key As String = DblViewId & DblInlineHelpResSuffix
                m_inlineHelp = DblGetResourceString(key)
                ' A missing resource is cached as an empty string so the lookup runs only
                ' once. The cache is kept even if a later DblInitialiser switches to another
                ' resource manager.
                If m_inlineHelp Is Nothing Then m_inlineHelp = String.Empty
            End If

            Return m_inlineHelp

        End Get
    End Property

    ''' <summary>
    ''' Les paramètres d'aide inline de la vue
    ''' </summary>
    <Category("Prisarex"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property DblHelpSettings() As DblViewHelpSettings
        Get
            Return m_helpSettings
        End Get
    End Property

#End Region

#Region " Init "

    ''' <summary>
    ''' Mettre à jour l'état initial de la vue
    ''' </summary>
    ''' <param name="prj">Le projet courant</param>
    ''' <param name="file">Le fichier dont les données sont affichées dans la vue.  Ne doit pas être null</param>
    ''' <param name="openMode">Le mode d'ouverture de la vue</param>
    ''' <returns>True si l'initialisation est OK </returns>
    ''' <remarks>Une méthode virtuelle de service est appelée en interne pour effectuer l'initialisation</remarks>
    Public Function DblInitialiser(ByVal prj As DblProjet, ByVal file As DblDatafile, ByVal openMode As DblViewOpenMode) As Boolean

        ' All three fields are assigned first, so overrides of DblInitialiserInterne and
        ' ResourceManager already see the project and file.
        m_prj = prj
        m_file = file
        m_openMode = openMode

        ' Si le fichier n'a pas été spécifié et que le projet est renseigné, alors utilise le fichier courant du projet
        If m_file Is Nothing AndAlso m_prj IsNot Nothing Then
            ' A null file is replaced only when a project is given. With neither, m_file stays
            ' Nothing.
            m_file = m_prj.FichierCourant
        End If

        ' Exécute le processus d'initialisation proprement dit
        Try
            ' The Finally block restores the cursor both on the early False return and on an
            ' exception.
            DblSetWaitCursor()
            ' If the subclass initialisation fails, commands, inline help and settings are not
            ' set up at all.
            If Not DblInitialiserInterne() Then Return False
            DblInitCommands()
            ' Runs after DblInitialiserInterne, so a subclass can adjust help settings or the
            ' project before the help text is resolved.
            DblInitInlineHelp()
            ' Settings are restored last, once all controls exist.
            DblRestoreSettings()
            Return True
        Finally
            DblSetDefaultCursor()
        End Try
    End Function

    ''' <summary>
    ''' Implantation de l'initialisation
    ''' </summary>
    ''' <returns>True si l'initialisation s'est bien passée</returns>
    ''' <remarks>A recouvrir si nécessaire par la sous-classe</remarks>
    Protected Overridable Function DblInitialiserInterne() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Initialiser les commandes
    ''' </summary>
    ''' <remarks>A recouvrir pour changer les paramètres du contrôle de commandes par défaut</remarks>
    Protected Overridable Sub DblInitCommands()
        If m_commands Is Nothing Then
            ' A commands control placed in the designer is reused (the first one returned).
            ' Otherwise a default one is created, docked at the bottom, with only the accept
            ' button shown.
            Dim lst As ArrayList = trig.windows.TControl.FindControlsOfType(Me, GetType(DblCommandsCtl))
            If lst.Count > 0 Then
                m_commands = DirectCast(lst(0), DblCommandsCtl)
            Else
                m_commands = New DblCommandsCtl
                m_commands.Dock = DockStyle.Bottom
                m_commands.DblCancelButtonVisible = False
                m_commands.DblAcceptButtonVisible = True
                Controls.Add(m_commands)
            End If
        End If
        ' Handlers are attached here whether the control was found, created, or assigned
        ' earlier by an override.
        AddHandler m_commands.DblAcceptClicked, AddressOf DblHandleAccept
        AddHandler m_commands.DblCancelClicked, AddressOf DblHandleCancel
        ' The Enter key triggers accept only if the view is already inside a form when this
        ' runs.
        If ParentForm IsNot Nothing Then
            ParentForm.AcceptButton = m_commands.DblAcceptButton
        End If
    End Sub

    ''' <summary>
    ''' Initialiser l'aide inline
    ''' </summary>
    ''' <remarks>A recouvrir pour changer l'emplacement ou le texte d'aide du contrôle d'aide par défaut</remarks>
    Protected Sub DblInitInlineHelp()

        ' Récupérer le texte de l'aide inline
        Dim htext As String = DblInlineHelp

        ' Renseigne les contrôles bindés
        Dim lst As ArrayList = trig.windows.TControl.FindControlsOfType(Me, GetType(DblInlineHelpCtl))
        ' Help controls placed in the view take priority. Each one receives the text, even
        ' when it is empty, and no control is created.
        If lst.Count > 0 Then
            For Each ctl As DblInlineHelpCtl In lst
                ctl.DblHelpText = htext
            Next
            Return
        End If

        ' Si aucun paramétrage spécifié via les propriétés du composant, ne fait rien
        With m_helpSettings
            ' Automatic creation needs both a parent control and a non-empty text.
            If .ParentControl Is Nothing OrElse String.IsNullOrEmpty(htext) Then Return
        End With

        ' Créer l'aide inline
        Dim ihlp As New DblInlineHelpCtl
        ihlp.Name = "ihelp"
        With m_helpSettings
            ihlp.Dock = .Dock
            ihlp.Margin = .Margin
            ' Children of a DblPanel are added through DblAddControl rather than Controls.Add.
            If TypeOf .ParentControl Is DblPanel Then
                DirectCast(.ParentControl, DblPanel).DblAddControl(ihlp)
            Else
                .ParentControl.Controls.Add(ihlp)
            End If
            ihlp.DblHelpText = htext
            ' Size.Empty means no limit was set, so the control keeps its own default.
            If .MaximumSize.IsEmpty = False Then
                ihlp.MaximumSize = .MaximumSize
            End If
        End With

    End Sub

#End Region

#Region " Local init settings "

    ''' <summary>
    ''' Enregistrer les réglages de la vue
    ''' </summary>
    ''' <remarks>Implantation non nécessaire</remarks>
    Public Overridable Sub DblDispose(ByVal dispcb As EventHandler)
    End Sub

    ''' <summary>
    ''' Restaller les réglages de la vue
    ''' </summary>
    ''' <remarks>Implantation non nécessaire</remarks>
    Public Overridable Sub DblRestoreSettings()
    End Sub


    ''' <summary>
    ''' Enregistrer les réglages de la vue
    ''' </summary>
    ''' <remarks>Implantation non nécessaire</remarks>
    Public Overridable Sub DblSaveSettings()
    End Sub

#End Region

#Region " Open View "

    ''' <summary>
    ''' Declencher l'ouverture d'une nouvelle vue
    ''' </summary>
    ''' <param name="descr">Description de la vue</param>
    ''' <param name="mode">Mode d'ouverture</param>
    Protected Sub DblOpenView(ByVal descr As DblViewDescr, ByVal mode As DblViewOpenMode)
        ' Requires DblSetHost to have been called first.
        m_host.DblOpenView(descr, mode)
    End Sub

#End Region

#Region " State "

    ''' <summary>
    ''' Changer l'état de la vue
    ''' </summary>
    Protected Overridable Sub DblChangeState(ByVal s As DblViewState)
        ' The state is stored before notifying, so handlers read the new value through
        ' DblState. With a host, only the host is notified and DblStateChanged is not raised
        ' here. Without a host, the event is raised directly.
        m_state = s
        If m_host IsNot Nothing Then
            ' Notifie l'hôte le cas échéant 
            m_host.DblHandleViewStateChange()
        Else
            ' Déclenche l'événement directement 
            OnDblStateChanged(EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Transition d'état
    ''' </summary>
    Protected Overridable Sub OnDblStateChanged(ByVal e As EventArgs)
        RaiseEvent DblStateChanged(Me, e)
    End Sub

#End Region

#Region " Activation/désactivation des contrôles de la vue "

    ''' <summary>
    ''' Désactiver l'UI pendant l'exécution d'un traitement de fond
    ''' </summary>
    ''' <param name="workerSupportsCancellation">True si le traitement de fond supporte l'annulation</param>
    Protected Sub DblDésactiverUI(ByVal workerSupportsCancellation As Boolean)

        ' Construire la liste des contrôles à désactiver 
        m_disclst.Clear()
        ' Only direct children are disabled. In Windows Forms, a disabled parent also disables
        ' its descendants. The progress control is skipped so its cancel command stays usable.
        ' The list records what DblRéactiverUI must re-enable.
        For Each ctl As Control In Controls
            If ctl IsNot m_progctl AndAlso ctl.Enabled Then
                m_disclst.Add(ctl)
                ctl.Enabled = False
            End If
        Next

        ' Passer le curseur de souris à l'état Wait
        DblSetWaitCursor()

        ' Créer la contrôle de gestion de progression 
        If m_progctl Is Nothing Then
            ' Created once and reused by later tasks. It is added after the loop, so it is
            ' never part of the disabled list.
            m_progctl = New DblProgressCtl
            m_progctl.Visible = False
            m_progctl.Dock = DockStyle.Bottom
            Controls.Add(m_progctl)
        End If
        m_progctl.DblInitialiser(workerSupportsCancellation)
        m_progctl.Visible = True
        ' Sending it to the back of the z-order makes it dock first, so it takes the outermost
        ' bottom strip, below any other bottom-docked control such as the commands bar.
        m_progctl.SendToBack()
    End Sub

    ''' <summary>
    ''' Ractiver l'UI après le traitement de fond
    ''' </summary>
    Protected Sub DblRéactiverUI()

        ' Cacher le contrôle d'avancement 
        If m_progctl IsNot Nothing Then
            ' Hidden rather than removed, so the next task reuses it.
            m_progctl.Visible = False

        End If

        ' Réactiver les contrôles qui ont été désactivés 
        For Each ctl As Control In m_disclst
            ctl.Enabled = True
        Next

        ' Restaurer le curseur standard 
        DblSetDefaultCursor()

    End Sub

#End Region

#Region " Cursor "

    ''' <summary>
    ''' Afficher le prompt permettant de confirmer l'annulation des modifs
    ''' </summary>
    ''' <remarks>Si la vue supporte la transition d'état, ne peut pas être trigguée si l'état est Busy</remarks>
    Public Overridable Function DblShowCancelChangesPrompt() As DialogResult
        ' None is the default answer. Subclasses that need a confirmation override this.
        Return DialogResult.None
    End Function

    ''' <summary>
    ''' Définir l'état du curseur de la souris comme étant occupé
    ''' </summary>
    Protected Sub DblSetWaitCursor()
        ' Has no effect while the view is not inside a form.
        If ParentForm IsNot Nothing Then ParentForm.Cursor = Cursors.WaitCursor
    End Sub

    ''' <summary>
    ''' Définir l'état classique du curseur
    ''' </summary>
    Protected Sub DblSetDefaultCursor()
        If ParentForm IsNot Nothing Then ParentForm.Cursor = Cursors.Default
    End Sub

#End Region

#Region " Background Worker "

    ''' <summary>
    ''' Exécuter une tâche de type DblWorker
    ''' </summary>
    ''' <param name="wrk">Tâche à exécuter</param>
    Protected Sub DblExécuterTraitementAsync(ByVal wrk As DblWorker)

        ' Détermine si le traitement de fond supporte l'annulation 
        Dim cancancel As Boolean = wrk.SupportsCancellation

        ' Désactiver l'UI pendant le traitement
        DblDésactiverUI(cancancel)

        ' Fonction à exécuter avec l'UI verrouillée 
        DblRunBeforeAsyncExec()

        ' Exécuter le traitement de fond 
        bgw.WorkerSupportsCancellation = cancancel
        m_wrkhlp = New DblWorkerHelper(wrk, bgw)
        ' The task itself is the worker argument, and its helper is built here on the UI
        ' thread. This must not be called while DblTraitementEnCours is True, because
        ' RunWorkerAsync throws InvalidOperationException on a busy worker.
        bgw.RunWorkerAsync(wrk)

    End Sub

    ''' <summary>
    ''' Run some stuff with locked UI
    ''' </summary>
    Protected Overridable Sub DblRunBeforeAsyncExec()
        ' Runs on the UI thread with controls already disabled and before the worker starts.
        ' Overrides should call the base method to keep the Busy state.
        DblChangeState(DblViewState.Busy)
    End Sub

    ''' <summary>
    ''' Run with unlocked UI
    ''' </summary>
    ''' <param name="canceled">Canceled state</param>
    Protected Overridable Sub DblRunAfterAsyncExec(ByVal canceled As Boolean)
        ' Called after the UI is re-enabled and before the error or end notification.
        DblChangeState(DblViewState.Normal)
    End Sub

    ''' <summary>
    ''' Prompt displayed when cancel is requested while running an asynchronous task
    ''' </summary>
    ''' <returns>True if the user confirms cancellation</returns>
    Protected Overridable Function DblCancelAsyncPrompt() As Boolean
        Dim msg As String = My.Resources.WorkerCancelPrompt
        Return trig.windows.TMsgbox.QuestionYesNo1(msg)
    End Function

    ''' <summary>
    ''' Cancel current asynchronous task
    ''' </summary>
    Protected Overridable Sub DblCancelAsync()
        ' m_wrkhlp is assigned before the worker starts, so cancelling is only meaningful while a task runs.
        ' The progress control is the only caller shown.
        If DblCancelAsyncPrompt() = False Then Return
        m_wrkhlp.Cancel()
    End Sub

    ''' <summary>
    ''' Notifier l'avancement
    ''' </summary>
    ''' <param name="e">Evénement à notifier</param>
    Private Sub DblNotifierAvancement(ByVal e As DblWorkerEventArgs)
        ' An event with no message, a negative current value and no positive maximum has
        ' nothing to show and is dropped. For example, "", -1, 0 is ignored, while any one of
        ' the three being set lets it through.
        If String.IsNullOrEmpty(e.Message) AndAlso e.CurrentValue < 0 AndAlso e.MaxValue <= 0 Then Return
        ' m_progctl exists here because DblDésactiverUI creates it before the worker starts.
        m_progctl.DblNotifierAvancement(e)
    End Sub

    ''' <summary>
    ''' Notifier l'erreur de traitement 
    ''' </summary>
    ''' <param name="e">L'exception</param>
    ''' <remarks>Virtuelle</remarks>
    Protected Overridable Sub DblNotifierErreurTraitement(ByVal e As Exception)
        ' Without a project, the exception is rethrown from the completion handler on the UI
        ' thread.
        If m_prj IsNot Nothing Then
            m_prj.Ctrl.NotifierException(e)
        Else
            Throw e
        End If
    End Sub

    ''' <summary>
    ''' Notifier la fin du traitement
    ''' </summary>
    ''' <param name="canceled">True si le traitement a été annulé</param>
    ''' <remarks>Virtuelle</remarks>
    Protected Overridable Sub DblNotifierFinTraintement(ByVal canceled As Boolean)
    End Sub

#End Region

#Region " Accept-Cancel "

    ''' <summary>
    ''' Accept current state
    ''' </summary>
    Public Function DblAccept() As Boolean
        ' Returns False unless DblAcceptInternal is overridden, because a Function with no
        ' Return yields its type's default.
        Return DblAcceptInternal()
    End Function

    ''' <summary>
    ''' Abstract method to overload
    ''' </summary>
    ''' <returns>True if the operation succeeded</returns>
    Protected Overridable Function DblAcceptInternal() As Boolean
    End Function

    ''' <summary>
    ''' Effectuer l'acceptation
    ''' </summary>
    Private Sub DblHandleAccept(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The result is ignored when accept comes from the button.
        DblAccept()
    End Sub

    ''' <summary>
    ''' Annuler les changements en cours
    ''' </summary>
    ''' <returns>True if the operation succeeded</returns>
    Public Function DblCancel() As Boolean
        ' Returns False unless DblCancelInternal is overridden.
        Return DblCancelInternal()
    End Function

    ''' <summary>
    ''' Abstract method to overload
    ''' </summary>
    Protected Overridable Function DblCancelInternal() As Boolean
    End Function

    ''' <summary>
    ''' Annuler les changements en cours
    ''' </summary>
    Private Sub DblHandleCancel(ByVal sender As Object, ByVal e As System.EventArgs)
        DblCancel()
    End Sub

    ''' <summary>
    ''' Confirmer l'annulation
    ''' </summary>
    ''' <returns>Dialog result about the changes cancellation</returns>
    Public Shared Function DblConfirmCancel() As Boolean
        ' Shared, so it can be called without a view instance. Returns True when the user
        ' confirms.
        Return trig.windows.TMsgbox.WarnOkCancel2(My.Resources.CancelChangesPrompt)
    End Function

    ''' <summary>
    ''' Confirm the cancellation
    ''' </summary>
    ''' <returns>True if the cancel has been confirmed</returns>
    Protected Function DblConfirmCancel(ByVal dt As DataTable, ByVal notify As Boolean) As Boolean

        ' Changes are rejected only after confirmation. dt may be Nothing just to ask, and
        ' notify sets the state back to Normal.
        If DblConfirmCancel() Then
            If dt IsNot Nothing Then dt.RejectChanges()
            If notify Then DblChangeState(DblViewState.Normal)
            Return True
        End If

        Return False

    End Function

#End Region

#Region " Handlers "

    ''' <summary>
    ''' Exécuter un traitement asynchrone
    ''' </summary>
    Private Sub bgw_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgw.DoWork
        ' Runs on the worker thread. Each task gets a new helper, created before the worker
        ' starts, so m_wrkhlp always refers to the latest task.
        Dim wrk As DblWorker = DirectCast(e.Argument, DblWorker)
        wrk.Execute(m_wrkhlp)
    End Sub

    ''' <summary>
    ''' Le traitement asynchrone s'est achevé 
    ''' </summary>
    Private Sub bgw_RunWorkerCompleted(ByVal sender As System.Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgw.RunWorkerCompleted
        ' The UI is re-enabled and the state reset before any notification, so dialogs shown
        ' by them appear with controls usable and the normal cursor.
        DblRéactiverUI()
        ' The cancel flag is taken from the helper, not from e.Cancelled.
        Dim canceled As Boolean = m_wrkhlp.Cancelled
        DblRunAfterAsyncExec(canceled)
        ' An error and the end notification are exclusive: DblNotifierFinTraintement is not
        ' called when the task failed.
        If e.Error IsNot Nothing Then
            DblNotifierErreurTraitement(e.Error)
        Else
            DblNotifierFinTraintement(canceled)
        End If
    End Sub

    ''' <summary>
    ''' Redispatcher l'événement d'avancement sur le thread UI
    ''' </summary>
    Private Sub DblHandleNotifierAvancement(ByVal sender As Object, ByVal e As DblWorkerEventArgs) Handles m_wrkhlp.DblNotifierAvancement
        DblNotifierAvancement(e)
    End Sub

    ''' <summary>
    ''' Demande d'annulation
    ''' </summary>
    Private Sub m_progctl_DblCancelRequested(ByVal sender As Object, ByVal e As EventArgs) Handles m_progctl.DblCancelRequested
        DblCancelAsync()
    End Sub

#End Region

End Class
