' A form view for correcting the city and postal code values of a loaded file against a reference
' set of communes, and for writing those corrections back to the database table in one
' transaction. DblInitialiserInterne builds the in-memory data object and binds the file grid
' through a static data view. Selecting or editing a row calls DblActualiserRéférence, which
' checks the city and, when it does not match, queues a reference search. The UI thread hands each
' search to a background worker loop through m_reflt_ns, under a lock on m_data, and the results
' come back through Invoke to fill the reference grid. Picking a reference row copies its name
' into the city cell, and DblAcceptInternal then runs DblEnregistrerCorrections, which issues one
' UPDATE per changed row keyed on the original city and postal code. DblDispose cancels the worker
' and calls its callback at once if the worker is idle, or later from RunWorkerCompleted.
Imports System.Windows.Forms
Imports trig
Imports trig.windows
Imports prisarex.ui
Imports DBC = prisarex

Public Class DblCorrectionCommunesView
    Inherits DblView

#Region " Constantes "

    '-----------------------------------------------------------------------

    Private Const InitSidebarWidth As Integer = 300

    '-----------------------------------------------------------------------

    Private Const VilleEditField As String = "VILLE"

    '-----------------------------------------------------------------------

    Private Const CpEditField As String = "CP"

#End Region

#Region " Membres privés "

    '-----------------------------------------------------------------------

    Private m_disabled As Boolean

    '-----------------------------------------------------------------------

    ' Champs Ville et Code Postal
    Private m_fcp As DblField
    ''' <summary>
    ''' Both fields come from the file's field definitions at initialisation. Their column names
    ''' build the UPDATE and its WHERE clause, while the in-memory table and grid use the fixed
    ''' names VILLE and CP.
    ''' </summary>
    Private m_fvl As DblField

    '-----------------------------------------------------------------------

    Private WithEvents m_data As DblCorrectionCommunesData

    '-----------------------------------------------------------------------

    ' Vue par défaut des données du fichier
    Private m_sview As TStaticDataView

    '-----------------------------------------------------------------------

    ' Nombre de corrections effectuées sur le fichier
    Private m_ccount As Integer

    '-----------------------------------------------------------------------

    ' Indique que la correction ville actuelle, définie à partir du
    ' champ Code Postal, corresponond parfaitement à une ville de la
    ' base de données commune de référence
    Private m_currentOk As Boolean

    '-----------------------------------------------------------------------

    ' Les données utilisées pour effectuer une recherche de communes de 
    ' référence correspondant à l'entrée utilisateur
    Private m_reflt_cur As String
    ''' <summary>
    ''' The search the worker loop is currently running. It is set and cleared in DblSearchInternal
    ''' and flagged Cancelled when a newer request arrives; it is read and written only inside
    ''' SyncLock m_data.
    ''' </summary>
    Private m_reflt_cs As DblVilleSearchParam
    ''' <summary>
    ''' The next search requested from the UI thread, waiting for the worker. A newer request
    ''' replaces one that has not started yet, so only the latest waiting request is run.
    ''' </summary>
    Private m_reflt_ns As DblVilleSearchParam
    ''' <summary>
    ''' The callback given to DblDispose, kept so RunWorkerCompleted can invoke it once the worker
    ''' has actually stopped.
    ''' </summary>
    Private m_reflt_dispcb As EventHandler

    '-----------------------------------------------------------------------

    Private m_fileFilter As String = String.Empty
    ''' <summary>
    ''' The default sort is city then department; clicking a column header replaces it with a
    ''' two-key order on VILLE and CP. This order and m_fileFilter are passed to the TStaticDataView
    ''' whenever it is rebuilt, so the current filter and sort survive a reload of the file table.
    ''' </summary>
    Private m_fileSortOrder As String = "VILLE, DEPARTEMENT"

    '-----------------------------------------------------------------------

    Private m_cxr As DataGridViewRow

#End Region

#Region " Constructeur "

    '-----------------------------------------------------------------------

    Public Sub New()

        ' Cet appel est requis par le concepteur.
        InitializeComponent()

        ' Initialiser les propriétés de la barre d'outils
        tb.DblDataGridView = dgvFile
        ' The checkbox is wrapped in a ToolStripControlHost so it can be added as a tool strip
        ' item. Its Click handler reapplies the grid filter.
        tb.DblAddItem(New ToolStripControlHost(Me.chkFiltreInsee))

        ' The cedex indicator always keeps this warning icon; DblActualiserWarningCedex only
        ' toggles its visibility.
        cedex.DblStatusImage = DblTheme.Current.Icons.WarningBmp32

    End Sub

#End Region

#Region " Gestion des données "

    '-----------------------------------------------------------------------

    Private Sub Trace(ByVal format As String, ByVal ParamArray args() As Object)
        ' Every message is prefixed with [ccomm]. The format and args go through String.Format
        ' first, so any braces in the resulting text are literal in the outer format.
        DblController.Trace.WriteLine(String.Format("[ccomm]: {0}", String.Format(format, args)))
    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblLayout()

        ' pfile receives the container width minus the splitter and InitSidebarWidth, unless the
        ' user has already moved the splitter. Example: a container 1000 wide with a 4-pixel
        ' splitter gives 1000 - 304 = 696; if the result falls below the splitter margin, half the
        ' container width is used instead.
        If splitter IsNot Nothing Then
            If splitter.DblChangedByUser Then Return
            Dim w As Integer = pcnt.Width - (splitter.Width + InitSidebarWidth)
            If w < splitter.DblSplitterMargin Then
                w = pcnt.Width \ 2
            End If
            pfile.Width = w
        End If

    End Sub

    '-----------------------------------------------------------------------

    Protected Overrides Function DblInitialiserInterne() As Boolean

        ' Without both a city field and a postal code field the view cannot work, so
        ' initialisation reports failure.
        m_fvl = m_file.ChampVille
        m_fcp = m_file.ChampCodePostal

        If m_fvl Is Nothing OrElse m_fcp Is Nothing Then
            Return False
        End If

        ' Files above 50000 records are not loaded at all. The content panel is hidden, and
        ' m_disabled stops grid settings from being saved or restored.
        If m_file.RecordCount > 50000 Then

            m_disabled = True
            pcnt.Visible = False

        Else

            ' Initialiser le compteur de corrections
            m_ccount = 0

            ' Créer l'objet donnée
            m_data = DblCorrectionCommunesData.Initialiser(m_file, True)

            ' Called only after m_data exists, because the scan reads m_data.FileTable.
            DblActualiserWarningCedex()

            ' Initialiser les limites des champs éditables
            dgcFileVille.MaxInputLength = m_data.FileTable.Columns(VilleEditField).MaxLength
            ' The input limits follow the MaxLength of each in-memory table column, so typed
            ' values stay within what the table accepts.
            dgcFileVilleNew.MaxInputLength = m_data.FileTable.Columns("VILLE_NEW").MaxLength
            dgcFileCP.MaxInputLength = m_data.FileTable.Columns(CpEditField).MaxLength
            dgcFileCpNew.MaxInputLength = m_data.FileTable.Columns("CP_NEW").MaxLength

            ' Pas de problème pour la modif des valeurs originales...
            dgcFileVille.ReadOnly = False
            dgcFileCP.ReadOnly = False
            ' Only the original VILLE and CP values are edited. The _NEW columns stay read-only
            ' and are shown in the light style together with the count column.
            dgcFileVilleNew.ReadOnly = True
            dgcFileCpNew.ReadOnly = True

            DblDataGridViewStyle.SetColumnStyle(dgcFileCount, dgvFile.DblStyle.Light)
            DblDataGridViewStyle.SetColumnStyle(dgcFileVilleNew, dgvFile.DblStyle.Light)
            DblDataGridViewStyle.SetColumnStyle(dgcFileCpNew, dgvFile.DblStyle.Light)

            pcnt.Visible = True
            m_disabled = False

            ' The filter is applied before switching to Init, which disables the command control
            ' until the data changes (see DblChangeState).
            DblActualiserFiltre()
            DblChangeState(DblViewState.Init)

        End If

        ' True is also returned for a disabled large file; only missing fields count as failure.
        Return True

    End Function

    '-----------------------------------------------------------------------

    Public Overrides Sub DblDispose(ByVal dispcb As System.EventHandler)

        ' The callback is stored before cancelling, so the completion handler can call it if the
        ' worker is still busy. If the worker is idle, the callback runs here immediately.
        m_reflt_dispcb = dispcb
        bgw.CancelAsync()
        If Not bgw.IsBusy AndAlso dispcb IsNot Nothing Then dispcb.Invoke(Me, EventArgs.Empty)

    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblHandleRunWorkerCompleted(ByVal sender As Object, _
        ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) _
        Handles bgw.RunWorkerCompleted

        ' The worker loop ends only when the form is disposed or cancellation is requested, so
        ' this normally follows DblDispose. With no stored callback, nothing happens.
        If m_reflt_dispcb IsNot Nothing Then
            m_reflt_dispcb.Invoke(Me, EventArgs.Empty)
        End If
    End Sub

    '-----------------------------------------------------------------------

    Protected Overrides Sub DblChangeState(ByVal state As DblViewState)
        ' The Init state disables the command control. Any other state, such as Dirty raised by
        ' changes in m_data, enables it.
        cmd.Enabled = (state <> DblViewState.Init)
        MyBase.DblChangeState(state)
    End Sub

#End Region

#Region " Filtre de données : vue, données filtrées, statistiques "

    '-----------------------------------------------------------------------

    Private Function DblGetDataRow(ByVal dgr As DataGridViewRow) As DataRow
        ' Grid rows bound through the binding source carry a DataRowView. Its underlying row is
        ' returned so that callers can cast it to TDataRow.
        Dim obj As Object = dgr.DataBoundItem
        If TypeOf obj Is DataRowView Then
            Return DirectCast(obj, DataRowView).Row
        Else
            Return obj
        End If
    End Function

    '-----------------------------------------------------------------------

    Private Sub DblActualiserFiltre()

        ' The static view is rebuilt only when it is missing or when m_data now holds a different
        ' FileTable, for example after Actualiser. Otherwise only the binding source filter
        ' changes.
        If m_sview Is Nothing OrElse m_sview.Table IsNot m_data.FileTable Then
            m_sview = New TStaticDataView(m_data.FileTable, m_fileFilter, m_fileSortOrder)
            bindsrcFile.DataSource = m_sview
        End If

        Dim f As String = tb.DblFilterText

        If Not String.IsNullOrEmpty(f) Then
            ' The search text is prepared once by PrepareViewFilterInClause. The same {0} pattern
            ' is then matched against the four columns: the original and new city and postal code.
            f = TDataHelper.PrepareViewFilterInClause(f, True)
            f = String.Format("(VILLE like {0}) or (CP like {0}) or (VILLE_NEW like {0}) or (CP_NEW like {0})", f)
        End If

        ' The checkbox keeps only rows whose VREF_DEP flag is false, ANDed with any text filter.
        ' Example: with text filter F the result is (F) and (not VREF_DEP); with no text it is
        ' just not VREF_DEP.
        If chkFiltreInsee.Checked Then
            If String.IsNullOrEmpty(f) Then
                f = "not VREF_DEP"
            Else
                f = String.Format("({0}) and (not VREF_DEP)", f)
            End If
        End If

        ' The filter is stored so that a rebuilt TStaticDataView starts with it. The record count
        ' shown is that of the filtered binding source.
        m_fileFilter = f
        bindsrcFile.Filter = f

        tb.DblSetRecordCountStatusText(bindsrcFile.Count)
    End Sub

    '-----------------------------------------------------------------------

    Private Function DblEnregistrerCorrections() As Boolean

        ' Returns True only when at least one UPDATE ran. False means there was nothing qualifying
        ' to save, the user refused every change, or an exception occurred. A row qualifies when
        ' VILLE or CP changed to a non-empty value.
        Dim corfvl As Boolean
        Dim corfcp As Boolean
        Dim lst As New List(Of TDataRow)
        Dim da As DataTable
        Dim cor As DblCorrectionStats

        Dim exst As Boolean
        Dim cn As TDbConnection
        Dim sb As sql.SqlFormatter
        Dim args As String
        Dim r As TDataRow

        ' One command and one WHERE builder are reused for every row and cleared on each
        ' iteration.
        Dim cmd As New sql.SqlUpdateCommand
        Dim swhere As New sql.SqlWhereStringBuilder(m_file.Cn.SqlFormatter)

        ' cvl holds the city column name and ccp the postal code column name.
        Dim cvl As String = VilleEditField
        Dim ccp As String = CpEditField

        cor = New DblCorrectionStats()

        ' Récupérer les données du fichier ayant été modifiées
        da = m_data.FileTable.GetChanges()
        ' GetChanges returns Nothing when no row was modified, which counts as a successful save
        ' with nothing to do.
        If da Is Nothing Then Return True

        ' Vérifier quelles données doivent être validées
        For Each r In da.Rows

            corfvl = False
            corfcp = False

            ' A cleared cell is not a correction: a value that changed to empty is ignored for
            ' that field.
            If r.HasItemChanged(cvl) AndAlso Not String.IsNullOrEmpty(r.GetString(cvl)) Then
                corfvl = True
            End If

            If r.HasItemChanged(ccp) AndAlso Not String.IsNullOrEmpty(r.GetString(ccp)) Then
                corfcp = True
            End If

            If corfvl Then

                ' If the row's city already matched a commune of its department when loaded
                ' (VREF_DEP_INIT), the user must confirm the change; the question shows the old
                ' and new names.
                If r.GetBoolean("VREF_DEP_INIT") Then
                    Dim msg As String = My.Resources.cor_ville_confModif
                    If Not TMsgbox.QuestionYesNo1(msg, NStr(r.Item(cvl, DataRowVersion.Original)), r.GetString(cvl)) Then
                        corfvl = False
                        ' Empêcher la validation des données afin de pouvoir
                        ' afficher les modifications à l'utilisateur
                        r.Item(cvl) = DBNull.Value
                    End If
                End If

            End If

            ' A row is kept if either field qualifies, so a postal code change is still saved even
            ' when the city change was refused.
            If corfvl OrElse corfcp Then
                lst.Add(r)
            End If

        Next

        ' With no qualifying row the result is False, so the caller neither reloads the data nor
        ' leaves the Dirty state.
        If lst.Count = 0 Then Return False

        ' Remettre à 0 le compteur de commandes exécutées si des corrections ont déjà été enregistrées
        If m_ccount > 0 Then cor.ExecCount = 0

        ' Récupérer les informations nécessaires au contrôleur de correction
        ' de la base de communes
        cn = m_file.Cn
        sb = cn.SqlFormatter

        ' Démarrer une transaction
        Try

            ' All row updates share one transaction: either every row is written, or the catch
            ' block rolls back all of them.
            cn.BeginTransaction()

            ' Préparer et exécuter les commandes de mise à jour
            For Each dr As TDataRow In lst

                ' Reprendre la commande
                cmd.Clear()
                ' The target table and the column names come from m_file and the DblField objects,
                ' not from the grid's VILLE and CP names.
                cmd.Target = m_file.Table

                exst = False
                args = String.Empty

                If dr.HasItemChanged(cvl) AndAlso Not String.IsNullOrEmpty(dr.GetString(cvl)) Then
                    cmd.Item(m_fvl.ColumnName) = dr.GetString(cvl)
                    ' The init column receives an expression built by SqlUserChangeExpr from the
                    ' original value. args collects the flag expressions for in_fields; when both
                    ' fields changed, they are joined with " + ". Example: a city-only change
                    ' gives args = cityFlags, and a change to both gives cityFlags + cpFlags.
                    cmd.Item(m_fvl.InitColumnName) = m_fvl.SqlUserChangeExpr(sb, dr.Item(cvl, DataRowVersion.Original))
                    args = m_fvl.SqlInitFlagsExpr("in_fields").ToString()
                    ' cor counts corrections per field, separately from RecordsUpdated, which
                    ' counts executed UPDATE commands.
                    cor(DblFieldId.Ville) += 1
                    exst = True
                End If

                If dr.HasItemChanged(ccp) AndAlso Not String.IsNullOrEmpty(dr.GetString(ccp)) Then
                    cmd.Item(m_fcp.ColumnName) = dr.GetString(ccp)
                    cmd.Item(m_fcp.InitColumnName) = m_fcp.SqlUserChangeExpr(sb, dr.Item(ccp, DataRowVersion.Original))
                    cor(DblFieldId.CodePostal) += 1
                    exst = True
                    If Not String.IsNullOrEmpty(args) Then
                        args += " + "
                    End If
                    args += m_fcp.SqlInitFlagsExpr("in_fields").ToString()
                End If

                If exst Then
                    swhere.Clear()
                    ' The WHERE clause matches only the original city and postal code pair. One
                    ' UPDATE therefore changes every record in the table that shares that pair,
                    ' which can be more than one record.
                    swhere.AppendClause(m_fvl.ColumnName, NStr(dr.Item(cvl, DataRowVersion.Original)))
                    swhere.AppendClause(m_fcp.ColumnName, NStr(dr.Item(ccp, DataRowVersion.Original)))
                    ' The flag expression is passed wrapped in SqlLiteral rather than as a plain
                    ' string value.
                    cmd.Item("in_fields") = New SqlLiteral(args)
                    ' All rows written in one save share the same cor.ExecDate in updated_on.
                    cmd.Item("updated_on") = cor.ExecDate
                    cmd.Where = swhere.ToString()
                    cn.ExecuteUpdateCommand(cmd)
                    cor.RecordsUpdated += 1
                End If

            Next

            ' Valider les mises à jour
            cn.CommitCurrentTransaction()
            ' Incremented only after a commit. A non-zero count makes later saves reset
            ' cor.ExecCount to 0.
            m_ccount += 1

            ' Écrire les statistiques dans la table des statistiques
            cor.CommandId = "correct.villes"
            ' The commit has already happened at this point. If writing the statistics fails, the
            ' catch finds no open transaction, so nothing is rolled back.
            m_file.EnregistrerStatsTraitement(cor, True)

            Return (cor.RecordsUpdated > 0)

        Catch ex As Exception

            ' Only an open transaction is rolled back; the error is then shown to the user and
            ' False is returned.
            If cn.IsInTransaction Then
                cn.RollbackCurrentTransaction()
            End If

            DBC.DblExceptionDlg.DisplayException(ex)
            Return False

        End Try

    End Function

    '-----------------------------------------------------------------------

    Protected Overrides Function DblAcceptInternal() As Boolean

        ' After a successful save, the file data is reloaded and the filter reapplied. This
        ' rebuilds the static view if Actualiser replaced FileTable.
        DblSetWaitCursor()
        Dim chg As Boolean

        Try
            chg = DblEnregistrerCorrections()
            If chg Then
                m_data.Actualiser()
                DblActualiserFiltre()
            End If
            Return chg
        Finally
            ' After a successful save, the view goes back to Init, which also disables the apply and
            ' cancel buttons (see DblChangeState).
            If chg Then DblChangeState(DblViewState.Init)
            DblSetDefaultCursor()
        End Try

    End Function

    '-----------------------------------------------------------------------

    Protected Overrides Function DblCancelInternal() As Boolean
        ' Whether cancelling proceeds is decided entirely by DblConfirmCancel on m_data.FileTable.
        Return DblConfirmCancel(m_data.FileTable, True)
    End Function

    '-----------------------------------------------------------------------

    Private Sub DblActualiserRéférence(ByVal editText As String)

        ' Updates the status line for the current file row. When editText is given (live typing in
        ' the city cell), the typed name is checked against the row's DEPARTEMENT through
        ' VérifierVille. Otherwise the stored VREF_DEP flag is used. A mismatch shows the
        ' reference grid and queues a search.
        Dim ok As Boolean
        Dim dr As DataGridViewRow
        Dim ddr As TDataRow
        Dim txt As String

        dr = dgvFile.CurrentRow
        If dr Is Nothing Then Return
        ddr = DirectCast(DblGetDataRow(dr), TDataRow)

        If Not String.IsNullOrEmpty(editText) Then
            ok = m_data.VérifierVille(editText, ddr.GetString("DEPARTEMENT"))
            txt = editText
        Else
            ok = ddr.GetBoolean("VREF_DEP")
            txt = ddr.GetString(VilleEditField)
        End If

        ' m_currentOk stops DblUpdateFromSelectedRef from overwriting a city that already matches.
        m_currentOk = ok
        If ok Then

            ' Trouvé
            status.DblStatusImage = DblTheme.Current.Icons.AcceptBmp32
            status.Text = String.Format(My.Resources.cor_ville_VilleOk, _
                txt, _
                ddr.GetString(CpEditField))
            dgvRef.Visible = False

        Else

            ' Pas trouvé
            status.DblStatusImage = DblTheme.Current.Icons.WarningBmp32
            ' VREF_AUTRE selects the cor_ville_VilleDeptDiff message instead of
            ' cor_ville_VilleInconnue.
            If ddr.GetBoolean("VREF_AUTRE") Then
                status.Text = String.Format(My.Resources.cor_ville_VilleDeptDiff, _
                    txt, _
                    ddr.GetString(CpEditField))
            Else
                status.Text = String.Format(My.Resources.cor_ville_VilleInconnue, _
                    txt, _
                    ddr.GetString(CpEditField))
            End If
            dgvRef.Visible = True
            ' editText is Nothing on a selection change; the search then falls back to the row's
            ' stored city.
            DblFiltrerRéférence(editText)

        End If

    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblFiltrerRéférence(ByVal flt As String)
        ' Targets the current file row.
        DblFiltrerRéférence(flt, Nothing)
    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblFiltrerRéférence(ByVal flt As String, ByVal dgr As DataGridViewRow)

        If m_data Is Nothing Then Return

        If dgr Is Nothing Then
            dgr = dgvFile.CurrentRow
            If dgr Is Nothing Then Return
        End If

        Dim r As TDataRow = DirectCast(DblGetDataRow(dgr), TDataRow)
        Dim dp As String

        ' The department is taken from the first two characters of a five-character postal code,
        ' otherwise from the DEPARTEMENT column. Example: CP 69003 gives 69, while a CP of 6900 or
        ' an empty CP falls back to DEPARTEMENT.
        dp = r.GetString(CpEditField)
        If String.IsNullOrEmpty(dp) OrElse dp.Length <> 5 Then
            dp = r.GetString("DEPARTEMENT")
        Else
            dp = dp.Substring(0, 2)
        End If

        Dim ref As String = r.GetString(VilleEditField)
        Dim aprx As Boolean

        ' With no typed text, or typed text equal to the stored city ignoring case, the stored
        ' city is searched in approximate mode. Any other typed text is searched in
        ' non-approximate mode. Example: a stored city PARSI with no edit gives an approximate
        ' search on PARSI.
        If String.IsNullOrEmpty(flt) OrElse 0 = String.Compare(ref, flt, True) Then
            flt = ref
            aprx = True
        Else
            aprx = False
        End If

        DblFiltrerRéférence(flt, dp, aprx)

    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblFiltrerRéférence(ByVal ville As String, ByVal dep As String, ByVal approx As Boolean)

        ' The city and department are joined with # into a key. A request whose key equals the
        ' previous one is ignored, so repeated selection or text events do not restart the same
        ' search. Example: LYON and 69 give LYON#69.
        Dim s As String = ville & "#" & dep
        If 0 = String.CompareOrdinal(s, m_reflt_cur) Then Return

        m_reflt_cur = s
        s = String.Empty

        ' Names shorter than two characters clear the reference list instead of searching.
        If String.IsNullOrEmpty(ville) OrElse ville.Length < 2 Then

            bindsrcRef.DataSource = Nothing

        Else

            Dim c As DblVilleSearchParam

            If approx Then
                ' The third argument is read back as MaxDist in the worker: 2 leads to
                ' SelectApprox and 0 to SelectLike.
                c = New DblVilleSearchParam(ville, dep, 2)
            Else
                c = New DblVilleSearchParam(ville, dep, 0)
            End If

            ' Under the lock shared with the worker, any running search is flagged Cancelled, and
            ' the new request replaces whatever was waiting.
            SyncLock m_data
                If m_reflt_cs IsNot Nothing Then
                    m_reflt_cs.Cancelled = True
                End If

                m_reflt_ns = c
            End SyncLock

            ' The worker loop runs until cancelled, so it is started only once. Later requests are
            ' picked up by its polling.
            If Not bgw.IsBusy Then
                bgw.RunWorkerAsync()
            End If

        End If

    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblUpdateFromSelectedRef(ByVal dgr As DataGridViewRow, ByVal selectNextRow As Boolean)

        ' A city already found in the reference (m_currentOk) is left untouched. In every case the
        ' method may still move to the next row afterwards.
        If Not m_currentOk Then

            Dim ddr As DataRow
            Dim r As DblVille

            If dgr Is Nothing Then
                ' Without an explicit row, exactly one selected reference row is required.
                If dgvRef.SelectedRows Is Nothing Then Return
                If dgvRef.SelectedRows.Count <> 1 Then Return
                dgr = dgvRef.SelectedRows.Item(0)
            End If

            ' Reference rows are bound to DblVille objects. The value is written into the current
            ' file row, not into the row that was clicked.
            r = dgr.DataBoundItem
            dgr = dgvFile.CurrentRow

            If dgr IsNot Nothing Then
                ddr = DblGetDataRow(dgr)
                ' Only the city is replaced. The postal code stays as entered. A cell being edited
                ' is ended first, or leaving the row would write the edited text back.
                dgvFile.EndEdit()
                ddr(VilleEditField) = r.Nom
            End If

        End If

        Try
            dgr = dgvFile.CurrentRow
            ' The view moves to the next row only when at most one row is selected and the current
            ' row is not the last. The new current cell is in the city column, so the next
            ' correction can be typed directly. Errors while moving are logged, not shown to the
            ' user.
            If selectNextRow AndAlso dgr IsNot Nothing AndAlso dgvFile.SelectedRows.Count <= 1 AndAlso dgr.Index < (dgvFile.RowCount - 1) Then
                dgvFile.CurrentCell = dgvFile.Rows(dgr.Index + 1).Cells(dgcFileVille.Index)
            End If
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try

    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblActualiserWarningCedex()
        ' The indicator is shown when the file has a cedex field and at least one city value
        ' matches CedexRegex; the scan stops at the first match. Before m_data exists, the
        ' indicator stays hidden.
        Dim b As Boolean = False
        If m_data IsNot Nothing AndAlso m_file.ChampId(DblFieldId.Cedex) IsNot Nothing Then
            For Each drv As DataRow In m_data.FileTable.Rows
                Dim m As System.Text.RegularExpressions.Match = DblNormePostale.CedexRegex.Match(NStr(drv(VilleEditField)))
                If m.Success Then
                    b = True
                    Exit For
                End If
            Next
        End If
        cedex.Visible = b
    End Sub

#End Region

#Region " Paramètres "

    '-----------------------------------------------------------------------

    Private Sub DblMoveRefSelection(ByVal delta As Integer)

        ' With no current row the move goes to row 0, and targets outside 0..RowCount-1 are
        ' ignored. Example: with 3 rows, current index 2 and delta 1, the target is 3, so nothing
        ' changes.
        Dim ri As Integer

        If dgvRef.CurrentRow IsNot Nothing Then
            ri = dgvRef.CurrentRow.Index + delta
        Else
            ri = 0
        End If

        If ri >= 0 AndAlso ri < dgvRef.RowCount Then
            dgvRef.CurrentCell = dgvRef.Rows(ri).Cells(dgcRefVille.Index)
        End If

    End Sub

    '-----------------------------------------------------------------------

    Public Overrides Sub DblSaveSettings()

        ' Empêcher l'enregistrement des propriétés de la grille
        ' si elle est vide
        If m_disabled Then Return

        ' Each grid keeps its layout under its own key in the file's settings, and the settings
        ' are then saved.
        prisarex.ui.DblDataGridView.DblSaveSettings(dgvFile, m_file.Settings, "cor.ville.file")
        prisarex.ui.DblDataGridView.DblSaveSettings(dgvRef, m_file.Settings, "cor.ville.ref")
        m_file.Settings.Save(False)

    End Sub

    '-----------------------------------------------------------------------

    Public Overrides Sub DblRestoreSettings()

        ' Si la grille est vide, ce qui est toujours le cas si m_disabled
        ' est True, arrêter immédiatement
        If m_disabled Then Return

        ' Uses the same keys as DblSaveSettings.
        prisarex.ui.DblDataGridView.DblRestoreSettings(dgvFile, m_file.Settings, "cor.ville.file")
        prisarex.ui.DblDataGridView.DblRestoreSettings(dgvRef, m_file.Settings, "cor.ville.ref")

    End Sub

#End Region

#Region " Gestion des événements "

    '-----------------------------------------------------------------------

    Private Sub dgvFile_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) _
    Handles dgvFile.ColumnHeaderMouseClick

        ' Only the VILLE and CP headers sort. Each click flips the glyph direction, starting with
        ' ascending when none is set, and the other field is the secondary key, always ascending.
        ' Example: a second click on CP gives "CP desc, VILLE".
        If e.Button <> MouseButtons.Left Then Return

        Dim f1 As String
        Dim f2 As String
        Dim dc As DataGridViewColumn

        If e.ColumnIndex = dgcFileVille.Index Then
            f1 = VilleEditField
            f2 = CpEditField
            dc = dgcFileVille
        ElseIf e.ColumnIndex = dgcFileCP.Index Then
            f1 = CpEditField
            f2 = VilleEditField
            dc = dgcFileCP
        Else
            Return
        End If

        Dim dir As SortOrder = dc.HeaderCell.SortGlyphDirection
        If dir = SortOrder.Ascending Then
            dir = SortOrder.Descending
        Else
            dir = SortOrder.Ascending
        End If
        dc.HeaderCell.SortGlyphDirection = dir
        If dir = SortOrder.Descending Then
            m_fileSortOrder = f1 & " desc, " & f2
        Else
            m_fileSortOrder = f1 & ", " & f2
        End If

        bindsrcFile.Sort = m_fileSortOrder

    End Sub

    '-----------------------------------------------------------------------

    Protected Overridable Sub DblHandleCellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) _
    Handles dgvFile.CellMouseClick, dgvRef.CellMouseClick
        ' Only right clicks on cells at or left of the city column index go further. Row header
        ' clicks (column -1) pass this check and select the city cell.
        If e.ColumnIndex > dgcFileVille.Index OrElse e.RowIndex < 0 Then Return
        If e.Button <> MouseButtons.Right Then Return
        Dim dgv As DataGridView = DirectCast(sender, DataGridView)
        Dim dgr As DataGridViewRow = dgv.Rows(e.RowIndex)
        ' Right-clicking an unselected row makes it current. Without Ctrl or Shift, the previous
        ' selection is cleared first.
        If Not dgr.Selected Then
            If (Control.ModifierKeys And (Keys.Control Or Keys.Shift)) = Keys.None Then
                dgv.ClearSelection()
            End If
            If e.ColumnIndex >= 0 Then
                dgv.CurrentCell = dgr.Cells(e.ColumnIndex)
            Else
                dgv.CurrentCell = dgr.Cells(dgcFileVille.Index)
            End If
        End If
        If dgv Is dgvFile Then
            ' For the file grid, the reference search is refreshed for the clicked row. The row is
            ' also kept in m_cxr for the context menu's fix command.
            DblFiltrerRéférence(Nothing, dgr)
            m_cxr = dgr
            cxmFile.Show(dgv, dgv.PointToClient(Control.MousePosition))
        Else
            cxmRef.Show(dgv, dgv.PointToClient(Control.MousePosition))
        End If
    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblHandleCellTextChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Only typing in the city column drives the live reference check, using the editing box's
        ' current text.
        Dim dgc As DataGridViewCell = dgvFile.CurrentCell
        If dgc Is Nothing OrElse dgc.ColumnIndex <> dgcFileVille.Index Then Return
        DblActualiserRéférence(DirectCast(sender, TextBox).Text)

    End Sub

    '-----------------------------------------------------------------------

    Private Sub dgvFile_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles dgvFile.SelectionChanged
        DblActualiserRéférence(Nothing)
    End Sub

    '-----------------------------------------------------------------------

    Private Sub dgvFile_CellFormatting(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs) _
    Handles dgvFile.CellFormatting
        ' The city cell is styled as an error unless VREF_AUTRE or VREF_DEP is set. The postal
        ' code cell is styled as an error when the city is known only through VREF_AUTRE, or when
        ' VREF_CP is false.
        If e.RowIndex < 0 OrElse e.RowIndex >= dgvFile.RowCount Then Return
        Dim r As TDataRow = DirectCast(DblGetDataRow(dgvFile.Rows(e.RowIndex)), TDataRow)
        Select Case e.ColumnIndex
            Case dgcFileVille.Index
                If r.GetBoolean("VREF_AUTRE") OrElse r.GetBoolean("VREF_DEP") Then Return
                DblDataGridViewStyle.SetCellStyle(e.CellStyle, dgvFile.DblStyle.Error)
            Case dgcFileCP.Index
                If Not r.GetBoolean("VREF_DEP") AndAlso r.GetBoolean("VREF_AUTRE") Then
                    DblDataGridViewStyle.SetCellStyle(e.CellStyle, dgvFile.DblStyle.Error)
                ElseIf Not r.GetBoolean("VREF_CP") Then
                    DblDataGridViewStyle.SetCellStyle(e.CellStyle, dgvFile.DblStyle.Error)
                End If
        End Select
    End Sub

    '-----------------------------------------------------------------------

    Private Sub dgvFile_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) _
    Handles dgvFile.EditingControlShowing
        Dim i As Integer = dgvFile.CurrentCell.ColumnIndex
        ' The handler is removed first so it is never attached twice to the same editing TextBox.
        ' It is reattached only for the city column, which is also forced to upper case.
        RemoveHandler DirectCast(e.Control, TextBox).TextChanged, AddressOf DblHandleCellTextChanged
        If i = dgcFileVille.Index Then
            DirectCast(e.Control, TextBox).CharacterCasing = CharacterCasing.Upper
            AddHandler DirectCast(e.Control, TextBox).TextChanged, AddressOf DblHandleCellTextChanged
        Else
            DirectCast(e.Control, TextBox).CharacterCasing = CharacterCasing.Normal
        End If
    End Sub

    '-----------------------------------------------------------------------

    Private Sub dgvRef_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles dgvRef.DoubleClick
        DblUpdateFromSelectedRef(Nothing, False)
    End Sub

    '-----------------------------------------------------------------------

    Private Sub m_data_DblFileDataChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
    Handles m_data.DblFileDataChanged
        ' Any change reported by m_data puts the view in Dirty, which enables the command control.
        DblChangeState(DblViewState.Dirty)
    End Sub

    '-----------------------------------------------------------------------

    Private Sub tb_DblSetFilterTextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb.DblFilterTextChanged
        DblActualiserFiltre()
    End Sub

    '-----------------------------------------------------------------------

    Private Sub chkFiltreInsee_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFiltreInsee.Click
        DblActualiserFiltre()
    End Sub

    '-----------------------------------------------------------------------

    Private Sub dgvFile_DblDataGridViewKeyPressed(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvFile.TDataGridViewKeyPressed
        ' Ctrl+Up and Ctrl+Down move the reference selection while focus stays in the file grid.
        ' Ctrl+Enter applies the selected reference, and with Shift added it also moves to the
        ' next file row.
        If Not e.Control Then Return
        Select Case e.KeyCode
            Case Keys.Up
                DblMoveRefSelection(-1)
                e.Handled = True
            Case Keys.Down
                DblMoveRefSelection(1)
                e.Handled = True
            Case Keys.Enter, Keys.Return
                DblUpdateFromSelectedRef(Nothing, e.Shift)
                e.Handled = True
        End Select
    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblSearchInternal()

        Dim l As List(Of DblVille)
        Dim cs As DblVilleSearchParam

        ' Takes the waiting request and marks it as current in one locked step, so the UI thread
        ' can flag it Cancelled or queue a newer one while the search runs.
        SyncLock m_data
            cs = Me.m_reflt_ns
            m_reflt_cs = m_reflt_ns
            m_reflt_ns = Nothing
        End SyncLock

        Trace("DblSearchLoop: ville={0}, dept={1}, dmax={2}", cs.Nom, cs.Dept, cs.MaxDist)

        ' MaxDist is 0 only for non-approximate requests.
        If cs.MaxDist = 0 Then
            l = m_data.RefVilles.SelectLike(cs)
        Else
            l = m_data.RefVilles.SelectApprox(cs)
        End If

        If l Is Nothing Then
            Trace("DblSearchLoop: rlst null")
        Else
            Trace("DblSearchLoop: rlst.count={0}", l.Count)
        End If

        ' Cleared after the search, so a later request no longer flags this finished one.
        SyncLock m_data
            m_reflt_cs = Nothing
        End SyncLock

        ' Results are passed to the UI thread only while the form still exists and no cancellation
        ' is pending. Invoke blocks the worker until the grid has been filled.
        If Not Me.IsDisposed AndAlso Me.IsHandleCreated AndAlso Not bgw.CancellationPending Then
            Trace("DblSearchLoop: ShowSearchResults")
            Me.Invoke(New DblShowSearchResultsDelegate(AddressOf Me.DblShowSearchResults), l)
            Trace("DblSearchLoop: done")
        End If

    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblSearchLoop(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) _
    Handles bgw.DoWork

        ' Polls every 50 ms for a waiting request until the form is disposed or DblDispose
        ' requests cancellation.
        While Not Me.IsDisposed AndAlso Not bgw.CancellationPending
            If m_reflt_ns Is Nothing Then
                System.Threading.Thread.Sleep(50)
            Else
                DblSearchInternal()
            End If
        End While

    End Sub

    '-----------------------------------------------------------------------

    Private Sub DblCancelCurrentSearch()
        ' Uses the same lock as the request handoff between the UI thread and the worker.
        SyncLock m_data
            If m_reflt_cs IsNot Nothing Then
                m_reflt_cs.Cancelled = True
            End If
        End SyncLock
    End Sub

    '-----------------------------------------------------------------------

    Private Delegate Sub DblShowSearchResultsDelegate(ByVal rlst As List(Of DblVille))

    ''' <summary>
    ''' Runs on the UI thread; position 0 selects the first result.
    ''' </summary>
    Private Sub DblShowSearchResults(ByVal rlst As List(Of DblVille))
        bindsrcRef.DataSource = rlst
        bindsrcRef.Position = 0
    End Sub

    '-----------------------------------------------------------------------

    Private Sub mnuFileFix_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuFileFix.Click
        ' The right-clicked row is made current first, because DblUpdateFromSelectedRef writes
        ' into the current file row. The check that the row still belongs to dgvFile guards
        ' against a row that is no longer in the grid.
        If m_cxr IsNot Nothing AndAlso m_cxr.DataGridView Is dgvFile Then dgvFile.CurrentCell = m_cxr.Cells(dgcFileVille.Index)
        DblUpdateFromSelectedRef(Nothing, False)
    End Sub

    '-----------------------------------------------------------------------

    Private Sub mnuRefFix_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuRefFix.Click
        DblUpdateFromSelectedRef(Nothing, False)
    End Sub

    '-----------------------------------------------------------------------

    Private Sub mnuRefNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuRefNext.Click
        DblMoveRefSelection(1)
    End Sub

    '-----------------------------------------------------------------------

    Private Sub mnuRefPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuRefPrev.Click
        DblMoveRefSelection(-1)
    End Sub

    '-----------------------------------------------------------------------

    Private Sub mnuRefCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuRefCopy.Click
        TDataGridViewHelper.CopySelectionToClipboard(Me.dgvRef)
    End Sub

    '-----------------------------------------------------------------------

    Private Sub mnuFileCopy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuFileCopy.Click
        dgvFile.TCopy()
    End Sub

    '-----------------------------------------------------------------------

    Private Sub mnuFilePaste_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles mnuFilePaste.Click
        dgvFile.TPaste()
    End Sub

    '-----------------------------------------------------------------------

    Private Sub pcnt_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pcnt.SizeChanged
        ' Resizing reapplies the initial split unless the user has moved the splitter.
        DblLayout()
    End Sub

#End Region

End Class
