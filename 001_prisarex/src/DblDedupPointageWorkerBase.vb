''' <summary>
''' Holds one typed table of deduplication rows and changes their `rstate` while keeping group
''' rules. It also raises `DataChanged`, gated by an enable flag and a nesting suspend counter.
''' Subclasses implement `ReadData`, which is expected to fill `m_data`, add the management columns
''' and snapshot initial values, and `SaveChanges`. `Reset` runs `ReadData` with events suspended.
''' Both state-changing paths edit inside `BeginLoadData`/`EndLoadData`, set `change_nr` to -1 on
''' each written row, call `OnRowStateChanged` only when the value differs, then call `LogChange`
''' and raise `DataChanged` once.
''' </summary>
Public MustInherit Class DblDedupPointageWorkerBase
    Protected m_batch As Boolean
    ''' <summary>
    ''' `m_mval` lets several Valid rows coexist in a group; `m_ainval` switches the toggle to a
    ''' three-state cycle and is exposed by `AllowInval`.
    ''' </summary>
    Private m_mval, m_ainval As Boolean

    Protected m_dataset As System.Data.DataSet
    Protected m_data As trig.TDataTable
    ''' <summary>
    ''' `m_eventsInit` is the event state to restore when the last suspension ends; `m_eventsSCount`
    ''' is the suspension depth.
    ''' </summary>
    Private m_events, m_eventsInit As Boolean
    Private m_eventsSCount As Integer
    Protected m_change_nr As Integer

    ''' <summary>
    ''' Names of the integer management columns added by `CreateMgmtColumns`; the report worker uses
    ''' `_seq` as its group sequence field.
    ''' </summary>
    Public Const StaticSortOrder As String = "_seq"
    Public Const StaticSortOrder2 As String = "_seq2"
    Protected Const RsDeleted As String = "_rsd"
    Protected Const RsRetained As String = "_rsr"
    Protected Const RsNull As String = "_rsn"
    Protected Const InitState As String = "_istate"
    Protected Const InitType As String = "_itype"

    Public Event DataChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Protected Sub New(ByVal batch As Boolean, ByVal mval As Boolean, ByVal ainval As Boolean)
        m_batch = batch
        m_mval = mval
        m_ainval = ainval
    End Sub

    ''' <summary>
    ''' `e` turns the `RowChanged` subscription on or off. `s` is True only from
    ''' `SuspendDataEvents`. Any other call makes `e` the new baseline and clears the suspension
    ''' depth.
    ''' </summary>
    Private Sub EnableDataEvents(ByVal e As Boolean, ByVal s As Boolean)
        ' déclarer ou ne plus déclarer les gestionnaires d'événements
        If m_events Then
            ' éviter de déclarer les gestionnaires plusieurs fois
            RemoveHandler m_data.RowChanged, AddressOf HandleDataRowChanged
        End If
        ' The handler is removed first whenever it was attached, so the table never holds it
        ' twice.
        If e Then
            AddHandler m_data.RowChanged, AddressOf HandleDataRowChanged
        End If

        m_events = e
        If Not s Then
            m_eventsInit = e
            m_eventsSCount = 0
        End If
    End Sub

    ''' <summary>
    ''' Calling this while suspended cancels all pending suspensions, because the depth is reset to
    ''' 0.
    ''' </summary>
    Public Sub EnableDataEvents(ByVal e As Boolean)
        EnableDataEvents(e, False)
    End Sub

    ''' <summary>
    ''' Nesting example: with events on, two Suspend calls give depth 2. The first Resume leaves
    ''' depth 1 with events still off. The second Resume restores the recorded True.
    ''' </summary>
    Public Sub SuspendDataEvents()
        If m_eventsSCount = 0 Then
            m_eventsInit = m_events
        End If
        EnableDataEvents(False, True)
        m_eventsSCount += 1
    End Sub

    Public Sub ResumeDataEvents()
        ' An unmatched Resume is ignored, so the depth never goes negative.
        If m_eventsSCount <= 0 Then Return
        m_eventsSCount -= 1
        If m_eventsSCount = 0 Then
            EnableDataEvents(m_eventsInit, False)
        End If
    End Sub

    Public Overridable Sub Reset()
        SuspendDataEvents()
        ' `Finally` guarantees the matching Resume even when `ReadData` throws.
        Try
            ReadData()
        Finally
            ResumeDataEvents()
        End Try
    End Sub

    Protected MustOverride Sub ReadData()
    Public MustOverride Sub SaveChanges()

    ' créer les colonnes additionnelles
    Protected Sub CreateMgmtColumns()
        ' `Columns.Add` throws on a duplicate name, so this may run only once per table.
        m_data.Columns.Add(StaticSortOrder, GetType(Integer))
        m_data.Columns.Add(StaticSortOrder2, GetType(Integer))
        m_data.Columns.Add(RsDeleted, GetType(Integer))
        m_data.Columns.Add(RsRetained, GetType(Integer))
        m_data.Columns.Add(RsNull, GetType(Integer))
        m_data.Columns.Add(InitState, GetType(Integer))
        m_data.Columns.Add(InitType, GetType(Integer))
    End Sub

    ' Remplir les colonnes de valeur initiale
    ' Cela devrait être fait seulement par ReadData
    Protected Sub SetInitValues(ByVal accept As Boolean)
        ' Snapshots `rstate`/`rtype` of every row into `_istate`/`_itype`. `AcceptChanges` then
        ' marks all rows unchanged, unless `accept` is False.
        Dim row As System.Data.DataRow
        For Each row In m_data.Rows
            row(InitState) = row("rstate")
            row(InitType) = row("rtype")
        Next

        ' à moins qu'on demande de ne pas accepter les changements,
        ' accepter. Cela permet de raffraichir la liste...
        If Not accept Then Return
        m_data.AcceptChanges()
    End Sub

    Public ReadOnly Property AllowInval() As Boolean
        Get
            Return m_ainval
        End Get
    End Property

    ''' <summary>
    ''' Hook called once after each batch of state edits; empty here.
    ''' </summary>
    Protected Overridable Sub LogChange()
    End Sub

    Protected Sub HandleDataRowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        OnDataRowChanged(e)
    End Sub

    Protected Overridable Sub OnDataRowChanged(ByVal e As System.EventArgs)
        ' `ChangeRowState` calls this directly, not through `RowChanged`, so this check is what
        ' silences it while events are off or suspended.
        If Not m_events Then Return
        RaiseEvent DataChanged(Me, e)
    End Sub

    Private Sub OnDataRowChanged()
        OnDataRowChanged(System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Returns False, so the base class refuses every state change; subclasses must override to
    ''' allow edits.
    ''' </summary>
    Public Overridable Function CanChangeRowState(ByVal r As trig.TDataRow) As Boolean
        Return False
    End Function

    Protected Overridable Sub OnRowStateChanged(ByVal row As trig.TDataRow)
    End Sub

    Public Sub ChangeRowState(ByVal row As trig.TDataRow, ByVal state As DblDedupRecState)
        If Not CanChangeRowState(row) Then Return

        ' `BeginLoadData` suspends notifications, index maintenance and constraints during the
        ' edits. `EndLoadData` in `Finally` restores them.
        m_data.BeginLoadData()
        Try
            Dim srow As trig.TDataRow, sql As String
            Dim other() As trig.TDataRow
            Dim i, oldstate As Integer
            i = row.GetInteger("id_ref")
            oldstate = row.GetInteger("rstate")
            row("rstate") = state
            ' Every row whose state is written here, including siblings demoted below, gets
            ' `change_nr` = -1.
            row("change_nr") = -1

            ' `rstate` is written even when unchanged; only the hook depends on an actual
            ' difference.
            If CInt(state) <> oldstate Then
                ' marquer le changement dans l'historique des versions
                OnRowStateChanged(row)
            End If

            ' mode groupe: il ne faut pas qu'il y ait plusieurs valides
            ' trouver tous les éléments du groupe avec un statut valide
            ' et les rendre invalides
            ' on ne fait pas cela avec AllowInval, parce dans ce mode
            ' les éléments valides peuvent coexister
            If Not m_mval AndAlso state = DblDedupRecState.Valid Then
                ' Siblings share `id` but have another `id_ref`. Example: setting row id=7,
                ' id_ref=3 to Valid selects id=7 rows with id_ref<>3. Any Valid ones become
                ' Retained; Deleted or Retained ones are untouched. Skipped when `m_mval` is True.
                sql = "(id = {0}) and (id_ref <> {1})"
                sql = String.Format(sql, row.GetInteger("id"), i)
                other = CType(m_data.Select(sql), trig.TDataRow())
                For Each srow In other
                    ' seulement s'il est valide, ne départir que les valides
                    ' et pas les invalides retenus ou en doublon
                    If srow.GetInteger("rstate") <> DblDedupRecState.Valid Then Continue For
                    srow("rstate") = DblDedupRecState.Retained
                    srow("change_nr") = -1
                Next
            End If

            LogChange()
        Finally
            m_data.EndLoadData()
            ' Raised even if an edit threw, and once per call.
            OnDataRowChanged()
        End Try
    End Sub

    Public Sub ChangeRowState(ByVal row As trig.TDataRow)
        Dim state As DblDedupRecState
        ' With `m_ainval` the cycle is Valid→Deleted→Retained, and any other state goes to Valid.
        ' Without it, Valid→Deleted and everything else goes to Valid.
        state = row.GetInteger("rstate")
        If m_ainval Then
            If state = DblDedupRecState.Valid Then
                state = DblDedupRecState.Deleted
            ElseIf state = DblDedupRecState.Deleted Then
                state = DblDedupRecState.Retained
            Else
                state = DblDedupRecState.Valid
            End If
        Else
            If state = DblDedupRecState.Valid Then
                state = DblDedupRecState.Deleted
            Else
                state = DblDedupRecState.Valid
            End If
        End If
        ChangeRowState(row, state)
    End Sub

    Public Sub ChangeMultipleRowsState(ByVal irows As System.Collections.Generic.IEnumerable(Of trig.TDataRow), ByVal rs As Nullable(Of DblDedupRecState), ByVal allowGroupRefStateChange As Boolean)
        Dim ur, inv, val, rows As Integer
        Dim rl As System.Collections.Generic.List(Of trig.TDataRow)
        rl = New System.Collections.Generic.List(Of trig.TDataRow)
        Dim r As trig.TDataRow
        Dim s As DblDedupRecState
        Dim st As Integer

        r = Nothing
        ' Rows refused by `CanChangeRowState` are dropped. `ur` counts Deleted rows; `val` counts
        ' Valid rows only when `m_mval` is set, otherwise it stays 0.
        For Each r In irows
            If Not CanChangeRowState(r) Then Continue For
            rl.Add(r)
            s = r.GetInteger("rstate")
            If s = DblDedupRecState.Deleted Then
                ur += 1
            ElseIf m_mval AndAlso s = DblDedupRecState.Valid Then
                val += 1
            End If
        Next

        ' A single row goes through `ChangeRowState`, so group demotion applies and
        ' `allowGroupRefStateChange` has no effect.
        If rl.Count = 1 Then
            If rs.HasValue Then
                ' un seul a été choisi: forcer l'état
                ChangeRowState(rl(0), rs.Value)
            Else
                ChangeRowState(rl(0))
            End If

        ElseIf rl.Count > 1 Then
            ' `rows` counts the rows that are neither Deleted nor counted as Valid.
            rows = rl.Count - (val + ur)

            ' plusieurs éléments choisis: il faut voir
            ' qu'est-ce qui risque d'occasionner
            ' le moins de changements
            If rs.HasValue Then
                ' ne pas changer s'il y avait déjà un état désiré
            ElseIf Not m_ainval Then
                ' Example with `m_mval`: 2 Valid and 1 Deleted gives 2≥1, so all become Deleted.
                ' Without `m_mval`, `val` is 0, so any Deleted row makes all Valid; otherwise all
                ' become Deleted.
                If val >= ur Then
                    rs = DblDedupRecState.Deleted
                Else
                    rs = DblDedupRecState.Valid
                End If
            Else
                ' Example: 4 rows, 2 Deleted, `m_mval` off gives rows=2; 2≥2, so all become
                ' Retained.
                If ur >= rows Then
                    rs = DblDedupRecState.Retained
                Else
                    rs = DblDedupRecState.Deleted
                End If
            End If

            m_data.BeginLoadData()
            Try
                ' Unlike the single-row path, no group siblings are demoted here; every selected
                ' row receives the same state.
                For Each r In rl
                    ' sauter les références de groupe
                    If Not allowGroupRefStateChange AndAlso _
                        r.GetInteger("rtype") = DblDedupRecType.GroupRef Then Continue For
                    st = r.GetInteger("rstate")

                    r("rstate") = rs.Value
                    r("change_nr") = -1

                    If CInt(rs.Value) <> st Then OnRowStateChanged(r)
                Next

                LogChange()
            Finally
                m_data.EndLoadData()
                OnDataRowChanged()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' For each distinct `id`, the group is selected once (the dictionary skips repeats), ordered
    ''' by `score_ref` descending. The first Valid row is kept and later ones become Deleted.
    ''' Example: Valid rows scored 90, 80 and 70 leave 90 Valid.
    ''' </summary>
    Private Sub CheckSingleValidItem(ByVal rows As System.Collections.Generic.IEnumerable(Of trig.TDataRow))
        Dim mv As Integer
        Dim ids As New Dictionary(Of Integer, trig.TDataRow())
        Dim id As Integer
        Dim r As trig.TDataRow

        For Each r In rows
            id = r.GetInteger("id")
            If ids.ContainsKey(id) Then Continue For
            ids.Add(id, CType(m_data.Select(String.Format("id={0}", id), "score_ref desc"), trig.TDataRow()))
        Next

        For Each id In ids.Keys
            mv = 0
            For Each r In ids(id)
                If r.GetInteger("rstate") <> DblDedupRecState.Valid Then Continue For
                mv += 1

                ' ne garder que la première valide, dégager les autres
                If mv <= 1 Then Continue For
                r("rstate") = DblDedupRecState.Deleted
                r("change_nr") = -1
            Next
        Next
    End Sub
End Class
