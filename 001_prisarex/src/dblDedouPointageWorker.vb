' Manages the pairing of duplicate records in one data file and writes every edit back to that
' file's ddbl table together with an undoable history. ReadData builds the in-memory table m_data:
' datafile rows are typed Simple, and ddbl rows are merged over them by id. CreateView fills the
' group-level columns and the static sort columns before it returns a view. Group, Ungroup and
' SetReference rewrite the rtype, rstate and id_ref columns, then rescore the affected groups
' through m_matcher. Each edited row is marked with change_nr = -1 until LogChange stores it in
' one transaction, and UndoLastChange rolls back the newest stored change.
Imports trig

Public Class DblDedouPointageWorker
    Inherits DblDedupPointageWorkerBase

    ''' <summary>
    ''' Column that ResetSortOrder fills with True for odd-numbered groups and False for even ones,
    ''' so the flag flips at every group boundary in view order.
    ''' </summary>
    Public Const AltRowFlagColumn As String = "_alt"

    Private m_file As DblDatafile
    Private m_idcn As String
    ''' <summary>
    ''' In-memory copy of ddbl keyed on id. LogChange copies its rows into the history table, then
    ''' uses its pending changes to delete and re-insert the matching rows in the database.
    ''' </summary>
    Private m_dblt As TDataTable    ' table ddbl
    ''' <summary>
    ''' A change is pushed only after LogChange commits it, and popped only after UndoLastChange has
    ''' reverted it in the database.
    ''' </summary>
    Private m_changes As New Stack(Of DblDedouChange)
    ''' <summary>
    ''' Created at the end of ReadData from the file's performance index and config id. UpdateGroup
    ''' and GetScoreDetails use it to score a member row against its reference row.
    ''' </summary>
    Private m_matcher As DblMatcherBase
    Private m_cview As DataView     ' tracks the most recent data view

    ''' <summary>
    ''' m_file must be assigned before ReadData runs, because ReadData reads the key column, tables
    ''' and connection from it.
    ''' </summary>
    Public Sub New(ByVal file As DblDatafile)
        MyBase.New(True, True, False)
        m_file = file
        ReadData()
    End Sub

    ''' <summary>
    ''' Writes msg through String.Format with args, prefixed by a fixed tag, to the controller's
    ''' trace output.
    ''' </summary>
    Private Sub Trace(ByVal msg As String, ByVal ParamArray args() As Object)
        DblController.Trace.WriteLine("[ddbl.pw]: " & String.Format(msg, args))
    End Sub

#Region " this data source helpers "

    ''' <summary>
    ''' Also called by UndoLastChange to reload everything after the database has been reverted.
    ''' </summary>
    Protected Overrides Sub ReadData()
        SuspendDataEvents()
        Try
            m_idcn = m_file.KeyColumnName

            ' read the ddbl data
            Trace("ReadData: ddbl")
            ' Raw ddbl rows. The primary key on id lets LogChange find a row with Rows.Find.
            m_dblt = m_file.Cn.ExecuteDataTable(String.Format("select * from {0}", m_file.TableDdbl), CommandType.Text, 0)
            m_dblt.Constraints.Add("pk", m_dblt.Columns("id"), True)

            ' read the datafile fields
            Trace("ReadData: data")
            ' Each datafile row starts with rtype Simple, and its key column value is copied into
            ' ord_s0, the group ordering key.
            Dim s As String = "select {0} as rtype, {2} as ord_s0, d.* from {1} as d"
            s = String.Format(s, CInt(DblDedupRecType.Simple), m_file.Table, m_idcn)
            Dim d As TDataTable = m_file.Cn.ExecuteDataTable(s)
            d.Constraints.Add("pk", d.Columns("id"), True)

            ' read the fields from ddbl
            m_data = d
            ' BeginLoadData turns off notifications and constraint checks while the merge and the
            ' extra columns are applied, until EndLoadData.
            m_data.BeginLoadData()
            Trace("ReadData")
            s = "select * from {0}"
            s = String.Format(s, m_file.TableDdbl)
            ' ddbl is read a second time so the merged copy has the extra group columns, while
            ' m_dblt keeps only the ddbl columns.
            d = m_file.Cn.ExecuteDataTable(s)

            'create additional columns
            d.Columns.Add("score_ref_max", GetType(Integer))
            d.Columns.Add("score_ref_min", GetType(Integer))
            d.Columns.Add("mcount", GetType(Integer))

            ' Merge matches rows on the id primary key of m_data, so a row with a ddbl record
            ' takes that record's rtype, rstate, id_ref and scores. A row without one keeps the
            ' Simple type from the query above.
            m_data.Merge(d)

            m_dataset = New DataSet("data")
            m_dataset.Tables.Add(m_data)

            ' create the relation between reference and matched records
            Dim r As New DataRelation("dref", m_data.Columns("id"), m_data.Columns("id_ref"))
            ' Links each row to the row whose id equals its id_ref. PrepareFilter relies on this
            ' relation for its "parent." expressions on grouped rows.
            m_data.ParentRelations.Add(r)

            ' create additonal columns in m_data
            CreateMgmtColumns()
            m_data.Columns.Add(AltRowFlagColumn, GetType(Boolean))
            m_data.EndLoadData()

            ' m_change_nr is seeded with the highest id in the change table only when it is still
            ' zero. After that, LogChange keeps it current.
            If m_change_nr = 0 Then
                s = String.Format("select max(id) from {0}", m_file.TableDdblC0)
                m_change_nr = m_file.Cn.ExecuteScalarInteger(s)
            End If

            Dim p As New DblMatcherParameters
            p.File1 = m_file
            p.PerfIndex = m_file.DdblPerfIndex
            p.ConfigId = m_file.DdblConfigId
            ' Built last, once m_data is complete.
            m_matcher = m_file.Projet.Ctrl.CreateMatcher(p)
        Finally
            ResumeDataEvents()
        End Try

    End Sub

    ''' <summary>
    ''' FixReferenceRows runs first so that principal rows marked Detruit hand their reference role
    ''' to a group member. Those reassignments are then saved in the same batch by BatchUpdate.
    ''' </summary>
    Public Overrides Sub SaveChanges()
        SuspendDataEvents()
        Try
            ' start by fixing the reference rows: principal rows marked as
            ' deleted get a new reference from their group
            FixReferenceRows()

            BatchUpdate()

            ' Reset comes from the base class and runs only after the batch has been logged. If
            ' BatchUpdate throws, it is skipped and only the finally block runs.
            Reset()

        Finally
            ResumeDataEvents()
        End Try
    End Sub

#End Region

#Region " change history and state management "

    ''' <summary>
    ''' Returns the most recently stored change, or Nothing if no change has been logged since this
    ''' worker was created.
    ''' </summary>
    Public ReadOnly Property LastChange() As DblDedouChange
        Get
            If m_changes.Count = 0 Then
                Return Nothing
            Else
                Return m_changes.Peek
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns True for every row, so the row state of any row may be changed.
    ''' </summary>
    Public Overrides Function CanChangeRowState(ByVal r As TDataRow) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Builds a view over m_data in one of two modes. The FichierDoublons and FichierDdbl modes
    ''' show a flat list filtered on the initial state and sorted by key. Every other filter shows
    ''' groups, filtered by PrepareFilter and ordered so that each group's rows are adjacent. The
    ''' view is kept in m_cview so that later group edits can refresh its alternating flags.
    ''' </summary>
    Public Function CreateView(ByVal f As DblDedupFilter, ByVal sortByState As Boolean) As DataView
        Trace("CreateView: rf={0}, score={1}, text={2}, sort={3}", f.rf, f.score, f.text, f.so)
        Dim filter As String
        Dim grouped As Boolean

        ' first assemble the filter

        Select Case f.rf
            Case DblDedupRecFilter.FichierDoublons
                grouped = False
                ' A flat list of the rows whose initial state is Detruit. A null state is excluded
                ' explicitly here, and included explicitly in the next case.
                filter = String.Format("(({0} is not null) and ({0} = {1}))", InitState, CInt(DblDedupRecState.Detruit))

            Case DblDedupRecFilter.FichierDdbl
                grouped = False
                filter = String.Format("(({0} is null) or ({0} <> {1}))", InitState, CInt(DblDedupRecState.Detruit))

            Case Else
                grouped = True
                filter = PrepareFilter(f.rf, f.score, f.text)

        End Select

        Trace("CreateView: flt={0}, grp={1}", filter, grouped)

        Dim sort As String

        If grouped Then
            Select Case f.so
                Case DblDedupSortOrder.MaxScore
                    ' The group key comes first, so whole groups are ordered by best score or by
                    ' match count. Ties fall back to ord_s0, which holds the reference row's key
                    ' for every row of the group.
                    sort = "score_ref_max desc, ord_s0"

                Case DblDedupSortOrder.Matches
                    sort = "mcount desc, ord_s0"

                Case Else
                    sort = "ord_s0"

            End Select

            If sortByState Then
                ' Within a group, id_ref keeps the members together. rtype then puts the rows in
                ' the enum order of their type values, and members are ordered by descending
                ' score.
                sort = String.Format("{0}, id_ref, rtype, rstate, score_ref desc, id", sort)
            Else
                sort = String.Format("{0}, id_ref, rtype, score_ref desc, id", sort)
            End If

        Else
            ' sort by the key column
            sort = m_idcn & ", id"
        End If

        Trace("CreateView: sort={0}", sort)

        If grouped Then
            ' reset all rs columns
            Trace("CreateView: ResetRsColumns")
            ' The group columns (counts, min and max score, mcount, ord_s0) must be current before
            ' the view is built, because both the filter and the sort read them.
            ResetRsColumns()
        End If

        SetInitValues(True)

        Trace("CreateView: new DataView")
        Dim v As New DataView(m_data, filter, sort, DataViewRowState.CurrentRows)

        If grouped Then
            ' reset the static sort order columns
            Trace("CreateView: ResetSortOrder")
            ' Numbers the rows in the order sorted above. The view is then re-sorted on those two
            ' stored numbers alone, so its order follows the assigned values and not the score or
            ' count columns that group edits may change later.
            ResetSortOrder(v, False)

            Trace("CreateView: update sort order")
            v.Sort = String.Format("{0}, {1}", StaticSortOrder, StaticSortOrder2)
        End If
        m_cview = v

        Return v
    End Function

#Region " filter helpers "

    ''' <summary>
    ''' Combines three parts: the record-type filter (plus pending rows when not in batch mode), the
    ''' user's text filter applied to each row or to its parent, and a maximum-score condition. Each
    ''' part that is present is ANDed onto the previous ones. An empty result means no filter.
    ''' </summary>
    Private Function PrepareFilter(ByVal rf As DblDedupRecFilter, ByVal score As Integer, ByVal filter As String) As String
        Dim s1 As String
        Dim s2 As String

        ' first the record filter
        Dim wb As New trig.sql.SqlWhereStringBuilder(trig.sql.SqlFormatter.SqlServer, " or ")
        PrepareRecFilter(wb, rf)

        ' also include the rows changed since the last load
        If Not m_batch Then
            If Not wb.IsEmpty Then
                ' Outside batch mode, rows that are still pending (-1) or that were stored after
                ' the last load are ORed into the record filter, so that rows just edited stay
                ' visible.
                wb.Append("(change_nr = -1)")
                wb.Append(String.Format("(change_nr > {0})", m_change_nr))
            End If
        End If
        s1 = wb.ToString

        ' then the user's specified filter (if any)
        If Not String.IsNullOrEmpty(filter) Then
            wb.Clear()
            ' For Regroupé rows the text filter is evaluated on the parent row through the dref
            ' relation, so a member is kept when its reference matches. Every other row is tested
            ' on its own columns.
            s2 = m_file.PrepareFilterExpression(filter, wb.fmt, "parent.{0}")
            s2 = String.Format("((rtype = {0}) and ({1}))", CInt(DblDedupRecType.Regroupé), s2)
            wb.Append(s2)

            s2 = m_file.PrepareFilterExpression(filter, wb.fmt, "{0}")
            s2 = String.Format("((rtype <> {0}) and ({1}))", CInt(DblDedupRecType.Regroupé), s2)
            wb.Append(s2)

            s2 = wb.ToString()
            If wb.IsEmpty OrElse String.IsNullOrEmpty(s1) Then
                s1 = s2
            Else
                s1 = "(" & s1 & ") and (" & s2 & ")"
            End If
        End If

        ' then add the score filter (if any)
        If rf = DblDedupRecFilter.Trouvés OrElse rf = DblDedupRecFilter.Pointés Then
            If score > 0 AndAlso score < 100 Then
                s2 = String.Format("score_ref_min <= {0}", score)
                If String.IsNullOrEmpty(s1) Then
                    s1 = s2
                Else
                    s1 = "(" & s1 & ") and (" & s2 & ")"
                End If
            End If
        End If

        Return s1
    End Function

    ''' <summary>
    ''' Turns the flag bits of rf into conditions joined with " and ". The result is added to wb
    ''' only if at least one condition was produced.
    ''' </summary>
    Private Sub PrepareRecFilter(ByVal wb As trig.sql.SqlWhereStringBuilder, ByVal rf As DblDedupRecFilter)
        Dim wb2 As New trig.sql.SqlWhereStringBuilder(wb.fmt, " and ")
        Dim s As String

        If rf = DblDedupRecFilter.FichierDdbl Then
            s = "({0} = 0)"
            s = String.Format(s, RsDeleted)
            wb2.Append(s)

        ElseIf rf = DblDedupRecFilter.FichierDoublons Then
            s = "({0} > 0)"
            s = String.Format(s, RsDeleted)
            wb2.Append(s)

        Else
            ' A condition is added only when exactly one of AvecDbl and SansDbl is set. AvecDbl
            ' alone keeps rows whose initial type is not Simple, SansDbl alone keeps Simple rows,
            ' and both or neither add no condition.
            If (rf And (DblDedupRecFilter.AvecDbl Or DblDedupRecFilter.SansDbl)) <> (DblDedupRecFilter.AvecDbl Or DblDedupRecFilter.SansDbl) Then
                If (rf And DblDedupRecFilter.AvecDbl) <> 0 Then
                    s = "({0} <> {1})"
                Else
                    s = "({0} = {1})"
                End If

                s = String.Format(s, InitType, CInt(DblDedupRecType.Simple))
                wb2.Append(s)
            End If

            ' Conservé and Supprimé work the same way. Conservé alone requires no deleted row
            ' (RsDeleted = 0), and Supprimé alone requires at least one.
            If (rf And (DblDedupRecFilter.Conservé Or DblDedupRecFilter.Supprimé)) <> (DblDedupRecFilter.Conservé Or DblDedupRecFilter.Supprimé) Then

                If (rf And DblDedupRecFilter.Conservé) <> 0 Then
                    s = "({0} = 0)"
                Else
                    s = "({0} > 0)"
                End If

                s = String.Format(s, RsDeleted)
                wb2.Append(s)
            End If
        End If

        If Not wb2.IsEmpty Then
            wb.Append(wb2.ToString)
        End If
    End Sub

#End Region

#Region " ResetRsColumns "

    ''' <summary>
    ''' Recomputes the group columns for the whole table in one pass over the rows sorted by id_ref.
    ''' It relies on the reference row carrying the same id_ref as its members. Each group is
    ''' written to its rows when the next group starts, and the last group is written after the
    ''' final row. Values are written only when they differ from what the row holds.
    ''' </summary>
    Private Sub ResetRsColumns()
        Dim idRef As Integer
        Dim ch As String = String.Empty
        Dim idRefLast As Integer = -1

        Dim drv As TDataRow
        Dim rs As New List(Of TDataRow)
        Dim drs As TDataRow

        ' attributes
        Dim rsState As DblDedupRecState
        Dim rsType As DblDedupRecType
        Dim cD, cN, cR As Integer
        Dim mcount As Integer
        Dim maxScore As Integer
        Dim minScore As Integer

        ' loop, reading data by group
        Dim rows As IEnumerator = CType(m_data.Select(String.Empty, "id_ref"), TDataRow()).GetEnumerator()
        Do
            Dim done As Boolean = Not rows.MoveNext()
            If Not done Then
                drv = CType(rows.Current, TDataRow)
                idRef = drv.GetInteger("id_ref")
                rsType = CType(drv.GetInteger("rtype"), DblDedupRecType)
                rsState = CType(drv.GetInteger("rstate"), DblDedupRecState)
            Else
                drv = Nothing
            End If

            ' new group (or end of data): update the previous group
            If done OrElse rsType = DblDedupRecType.Simple OrElse idRef = 0 OrElse idRef <> idRefLast Then
                drs = Nothing
                If idRefLast > 0 Then
                    ' search for the "parent" row
                    drs = m_data.Rows.Find(idRefLast)
                End If

                If drs IsNot Nothing Then
                    ' copy group values
                    ch = drs.GetString("ord_s0")

                    ' the ref line
                    If Not rs.Contains(drs) Then rs.Add(drs)
                End If

                ' update the group in m_data
                For Each drs In rs
                    ' Example: a Principal row in state Aucun with three Regroupé rows, two
                    ' Detruit and one Reference, gives cD = 2, cR = 1, cN = 1 and mcount = 4.
                    ' Every one of the four rows receives these values.
                    If drs.IsDBNull(RsDeleted) OrElse Not cD = drs.GetInteger(RsDeleted) Then
                        drs(RsDeleted) = cD
                    End If
                    If drs.IsDBNull(RsRetained) OrElse Not cR = drs.GetInteger(RsRetained) Then
                        drs(RsRetained) = cR
                    End If
                    If drs.IsDBNull(RsNull) OrElse Not cN = drs.GetInteger(RsNull) Then
                        drs(RsNull) = cN
                    End If
                    If drs.IsNull("score_ref_max") OrElse Not drs.GetInteger("score_ref_max") = maxScore Then
                        drs("score_ref_max") = maxScore
                    End If
                    If drs.IsNull("score_ref_min") OrElse Not drs.GetInteger("score_ref_min") = minScore Then
                        drs("score_ref_min") = minScore
                    End If
                    If drs.IsNull("mcount") OrElse Not drs.GetInteger("mcount") = mcount Then
                        drs("mcount") = mcount
                    End If
                    If drs.IsNull("ord_s0") OrElse Not String.CompareOrdinal(drs.GetString("ord_s0"), ch) = 0 Then
                        drs("ord_s0") = ch
                    End If
                Next

                ' exit the loop when we're finished (so we update the last record)
                If done Then Exit Do

                ' prepare for the new record
                rs.Clear()
                cD = 0
                cR = 0
                cN = 0
                maxScore = 0
                ' minScore starts at 100 and maxScore at 0, so a group with no Regroupé rows keeps
                ' these starting values.
                minScore = 100
                mcount = 0
                idRefLast = idRef
            End If
            ' On the first pass rs is empty and idRefLast is -1, so the initial group close above
            ' writes nothing.
            rs.Add(drv)

            ' update values
            If rsType = DblDedupRecType.Regroupé OrElse rsType = DblDedupRecType.Principal Then
                Select Case rsState
                    Case DblDedupRecState.Detruit : cD += 1
                    Case DblDedupRecState.Reference : cR += 1
                    Case Else : cN += 1
                End Select

            ElseIf rsType = DblDedupRecType.Simple Then
                If rsState = DblDedupRecState.Detruit Then
                    ' A Simple row counts as one deleted or one neutral record, depending on its
                    ' state.
                    cD = 1
                Else
                    cN = 1
                End If
            End If
            mcount += 1


            If rsType = DblDedupRecType.Regroupé Then
                ' Only Regroupé rows carry a score against their reference. With member scores 85
                ' and 92, the group gets max 92 and min 85.
                Dim iRef As Integer = drv.GetInteger("score_ref")
                maxScore = Math.Max(maxScore, iRef)
                minScore = Math.Min(minScore, iRef)
            End If

            ' If the group's reference row is not found when the group closes, this key of the
            ' last row read remains the group's ord_s0.
            ch = drv.GetString(m_idcn)
        Loop

    End Sub

#End Region

#Region " assign static sort order "

    ''' <summary>
    ''' Walks the view in order. sort0 goes up by one at each new group, and sort1 numbers the rows
    ''' within a group from 0. Example: Principal 5, Regroupé 7 and 9 (id_ref 5), then Simple 6 get
    ''' sort0 1,1,1,2, sort1 0,1,2,0 and the flag True,True,True,False. With alt = True only the
    ''' flag is updated.
    ''' </summary>
    Private Sub ResetSortOrder(ByVal view As DataView, ByVal alt As Boolean)
        Dim drv As DataRowView
        Dim idRef As Integer
        Dim idLast0 As Integer = -1

        Dim sort0 As Integer = 0
        Dim sort1 As Integer = 0

        ' loop in assigning the static sort order
        For Each drv In view
            ' A Regroupé row belongs to the group of its id_ref, and every other row starts or
            ' identifies a group by its own id.
            If CInt(drv("rtype")) = DblDedupRecType.Regroupé Then
                idRef = CInt(drv("id_ref"))
            Else
                idRef = CInt(drv("id"))
            End If

            If idRef <> idLast0 Then
                sort0 += 1
                sort1 = 0
                idLast0 = idRef
            End If

            If Not alt Then
                If trig_lib.NInteger(drv(StaticSortOrder)) <> sort0 Then
                    drv(StaticSortOrder) = sort0
                End If
                If trig_lib.NInteger(drv(StaticSortOrder2)) <> sort1 Then
                    drv(StaticSortOrder2) = sort1
                End If
            End If
            drv(AltRowFlagColumn) = ((sort0 Mod 2) = 1)
            sort1 += 1

        Next

    End Sub

#End Region

    ''' <summary>
    ''' Makes a Regroupé row the reference of its group, then stores the result as one SetReference
    ''' change.
    ''' </summary>
    Public Sub SetReference(ByVal row As TDataRow)
        m_data.BeginLoadData()
        Try
            SetReferenceInternal(row)
            Dim t As DblDedouChangeType = DblDedouChangeType.SetReference,
                s As String = GetChangeDescription(t, Nothing, row)
            LogChange(DblDedouChangeType.SetReference, s)
        Finally
            m_data.EndLoadData()
        End Try
    End Sub

    ''' <summary>
    ''' Moves the reference of the group led by row to a member. It takes the highest-scoring member
    ''' not marked Detruit, or, when autoselect is set, the highest-scoring member even if all are
    ''' Detruit. It returns the new reference, Nothing if none qualified, or row itself if the group
    ''' has no members.
    ''' </summary>
    Private Function SetReferenceAuto(ByVal row As TDataRow, ByVal autoselect As Boolean) As TDataRow
        Dim idRef As Integer = row.GetInteger("id")
        Dim s As String = String.Format("(id_ref = {0}) and (rtype = {1})", idRef, CInt(DblDedupRecType.Regroupé))
        Dim rows As System.Data.DataRow() = m_data.Select(s, "score_ref desc")
        Dim ref As TDataRow

        If rows IsNot Nothing AndAlso rows.Length > 0 Then
            ' try to locate the first row thats not marked as deleted..
            ref = Nothing
            For Each dr As TDataRow In rows
                If dr.GetInteger("rstate") <> DblDedupRecState.Detruit Then
                    ref = dr
                    Exit For
                End If
            Next

            If ref Is Nothing AndAlso autoselect Then
                ' ..or use the "bester" row
                ref = CType(rows(0), TDataRow)
            End If

            If ref IsNot Nothing Then
                SetReferenceInternal(ref)
                idRef = ref.GetInteger("id")

                ' make sure that the requested row is no reference
                row("id_ref") = idRef
                ' Makes sure row ends up as a Regroupé member of the new reference.
                row("rtype") = DblDedupRecType.Regroupé
            End If
        Else
            ref = row
        End If

        Return ref
    End Function

    ''' <summary>
    ''' Swaps roles within a group: row must be Regroupé and is promoted to Principal, its old
    ''' reference is demoted to a Detruit member, and every other member is re-pointed to row and
    ''' set to Detruit. All touched rows get change_nr = -1 so LogChange picks them up. UpdateGroup
    ''' then rescores the members against the new reference.
    ''' </summary>
    Private Sub SetReferenceInternal(ByVal row As TDataRow)
        Dim idRef As Integer = row.GetInteger("id")
        Dim oldRef As Integer = row.GetInteger("id_ref")
        Dim r0 As TDataRow, rn As TDataRow
        Dim rType As DblDedupRecType = CType(row.GetInteger("rtype"), DblDedupRecType)

        If rType <> DblDedupRecType.Regroupé Then
            ' Only a member row can be promoted. Any other type raises ArgumentException before
            ' anything is modified.
            Throw New ArgumentException(String.Format("Invalid row type: id={0}, rtype={1}", idRef, rType))
        End If

        ' get the "offer" rows
        rn = m_data.Rows.Find(oldRef)
        Dim matches As DataRow() = m_data.Select(String.Format("(id_ref = {0}) and (id <> {1})", oldRef, idRef))

        ' first make the old one a regroupé
        rn("rtype") = DblDedupRecType.Regroupé
        rn("rstate") = DblDedupRecState.Detruit
        rn("id_ref") = idRef
        ' The demoted row takes over row's score and its position within the group.
        rn("score_ref") = row("score_ref")
        rn("user_changes") = 1 + rn.GetInteger("user_changes")
        rn("change_nr") = -1
        rn(StaticSortOrder2) = row(StaticSortOrder2)

        ' then the new reference
        row("rtype") = DblDedupRecType.Principal
        row("rstate") = DblDedupRecState.Aucun
        row("id_ref") = idRef
        row("score_ref") = System.DBNull.Value
        row("user_changes") = 1 + row.GetInteger("user_changes")
        row("change_nr") = -1
        row(StaticSortOrder2) = 1

        ' also change all records (independet of type) to reference this record
        For Each r0 In matches
            r0("id_ref") = idRef
            r0("change_nr") = -1
            r0("rstate") = DblDedupRecState.Detruit
        Next

        UpdateGroup(idRef)
    End Sub

    ''' <summary>
    ''' Repairs each Principal row marked Detruit by handing its group to a member that is not
    ''' Detruit. With autoselect off, a group whose members are all Detruit is left as it is.
    ''' </summary>
    Private Sub FixReferenceRows()
        Dim dr As TDataRow

        Dim s As String = "(rtype = {0}) and (rstate = {1})"
        s = String.Format(s, CInt(DblDedupRecType.Principal), CInt(DblDedupRecState.Detruit))

        Dim rows As DataRow() = m_data.Select(s)
        For Each dr In rows
            SetReferenceAuto(dr, False)
        Next
    End Sub

    ''' <summary>
    ''' Wraps the grouping in a load-data block, then logs it as a single change whose text is built
    ''' from the moved rows and the reference.
    ''' </summary>
    Private Overloads Sub GroupInternal(ByVal rows As IEnumerable(Of TDataRow), ByVal refRow As TDataRow, ByVal changeType As DblDedouChangeType)
        m_data.BeginLoadData()
        Try
            GroupInternal(rows, refRow)
            Dim d As String = GetChangeDescription(changeType, rows, refRow)
            LogChange(changeType, d)
        Finally
            m_data.EndLoadData()
        End Try
    End Sub

    ''' <summary>
    ''' Picks the reference when none is given: the first Principal row among rows, or else the
    ''' first row. Rows already in the reference's group are dropped. Example: rows 3 (Principal), 8
    ''' and 11 give reference 3, change type GroupAsExisting, and moved rows 8 and 11. The reference
    ''' is returned.
    ''' </summary>
    Public Function Group(ByVal rows As IEnumerable(Of TDataRow), ByVal ref As TDataRow) As TDataRow
        Dim ct As DblDedouChangeType
        Dim idRef As Integer
        Dim r As TDataRow
        Dim rows2 As List(Of TDataRow)

        If ref Is Nothing Then
            rows2 = New List(Of TDataRow)
            For Each r In rows
                If ref Is Nothing AndAlso r.GetInteger("rtype") = DblDedupRecType.Principal Then
                    ref = r
                Else
                    rows2.Add(r)
                End If
            Next

            ' no principal? just take the first one
            If ref Is Nothing Then
                ref = rows2(0)
                rows2.RemoveAt(0)
            End If
            rows = rows2
        End If


        ' Joining a row that is already a Principal adds to an existing group. Any other reference
        ' row starts a new group.
        If ref.GetInteger("rtype") = DblDedupRecType.Principal Then
            ct = DblDedouChangeType.GroupAsExisting
        Else
            ct = DblDedouChangeType.GroupAsNew
        End If

        idRef = ref.GetInteger("id")

        ' copy the rows which are not yet in the group of idRef
        rows2 = New List(Of TDataRow)
        For Each r In rows
            If r.GetInteger("id_ref") <> idRef Then
                rows2.Add(r)
            End If
        Next

        GroupInternal(rows2, ref, ct)
        Return ref
    End Function

    Public Function [Group](ByVal rows As IEnumerable(Of TDataRow)) As TDataRow
        Return Group(rows, Nothing)
    End Function

    ''' <summary>
    ''' Moves rows under refRow. It first ungroups the rows (and refRow if it is a member), so their
    ''' former groups hand off their references correctly. It then rewrites the rows as Detruit
    ''' members numbered 1..n within the group and makes refRow the Principal with position 0.
    ''' Finally every group touched is rescored.
    ''' </summary>
    Private Overloads Sub GroupInternal(ByVal rows As IEnumerable(Of TDataRow), ByVal refRow As TDataRow)
        Dim d As New Dictionary(Of Integer, DBNull)
        Dim drv As TDataRow
        Dim idRef As Integer = refRow.GetInteger("id")
        Dim rtype As DblDedupRecType = CType(CInt(refRow("rtype")), DblDedupRecType)

        ' The dictionary is used as a set of group ids to refresh. It starts with the new group
        ' and adds the former group of each moved member, which may now be empty or need
        ' rescoring.
        d.Add(idRef, DBNull.Value)
        For Each drv In rows
            If drv.GetInteger("rtype") = DblDedupRecType.Regroupé Then
                d(drv.GetInteger("id_ref")) = DBNull.Value
            End If
        Next

        ' make this record a regroup record of refRow
        UngroupInternal(rows)
        If rtype = DblDedupRecType.Regroupé Then UngroupInternal(New TDataRow() {refRow})

        Dim so As Integer = 0
        For Each drv In rows
            drv("rtype") = DblDedupRecType.Regroupé
            drv("rstate") = DblDedupRecState.Detruit
            drv("id_ref") = idRef
            drv("score_ref") = DBNull.Value
            drv("user_changes") = 1 + drv.GetInteger("user_changes")
            drv("change_nr") = -1
            so += 1
            drv(StaticSortOrder2) = so
        Next

        With refRow
            .Item("rtype") = DblDedupRecType.Principal
            .Item("rstate") = DblDedupRecState.Aucun
            .Item("id_ref") = idRef
            .Item("score_ref") = DBNull.Value
            .Item("user_changes") = 1 + refRow.GetInteger("user_changes")
            .Item("change_nr") = -1
            .Item(StaticSortOrder2) = 0
        End With

        ' A former group left without members is turned back into a single record by UpdateGroup.
        For Each idRef In d.Keys
            UpdateGroup(idRef)
        Next

        ' update sort order columns
        If m_cview IsNot Nothing Then
            ' Only the alternating flags are refreshed here. The static sort numbers set above
            ' stay as they were assigned.
            ResetSortOrder(m_cview, True)
        End If
    End Sub

    ''' <summary>
    ''' Returns the given rows to single records and stores the result as one RemoveFromGroup
    ''' change.
    ''' </summary>
    Public Sub Ungroup(ByVal rows As IEnumerable(Of TDataRow))
        m_data.BeginLoadData()
        Try
            UngroupInternal(rows)
            Dim t As DblDedouChangeType = DblDedouChangeType.RemoveFromGroup,
                s As String = GetChangeDescription(t, rows, Nothing)
            LogChange(t, s)
        Finally
            m_data.EndLoadData()
        End Try
    End Sub

    ''' <summary>
    ''' Handles each row by type. A member becomes single and its old group is queued for rescoring.
    ''' A Principal first hands its group to the best member (accepting a Detruit one if needed),
    ''' then becomes single, and the new reference's group is queued. Simple rows are left
    ''' unchanged.
    ''' </summary>
    Private Sub UngroupInternal(ByVal rows As IEnumerable(Of TDataRow))
        Dim id As Integer
        Dim r0 As TDataRow
        Dim drv As TDataRow
        Dim d As New Dictionary(Of Integer, DBNull)


        For Each drv In rows
            id = 0
            Select Case drv.GetInteger("rtype")
                Case DblDedupRecType.Regroupé
                    id = drv.GetInteger("id_ref")
                    ChangeToSingleRecord(drv)

                Case DblDedupRecType.Principal
                    r0 = SetReferenceAuto(drv, True)
                    If r0 IsNot Nothing Then
                        id = r0.GetInteger("id")
                    End If
                    ChangeToSingleRecord(drv)
            End Select

            If id <> 0 Then d(id) = DBNull.Value
        Next

        For Each id In d.Keys
            UpdateGroup(id)
        Next

        ' update sort order columns
        If m_cview IsNot Nothing Then
            ResetSortOrder(m_cview, True)
        End If
    End Sub

    ''' <summary>
    ''' Recomputes a group from its reference row. Each Regroupé member is rescored against the
    ''' reference and takes the reference's StaticSortOrder and ord_s0, so it sorts with the
    ''' reference. The reference gets the min and max scores and mcount, which here counts only the
    ''' members. With no members, the reference becomes a single record.
    ''' </summary>
    Private Sub UpdateGroup(ByVal id_ref As Integer)
        Dim r0 As TDataRow
        Dim so As String
        Dim score As Integer
        Dim maxScore As Integer
        Dim minScore As Integer

        Dim rRef As TDataRow = m_data.Rows.Find(id_ref)
        rRef.Item("user_changes") = 1 + rRef.GetInteger("user_changes")

        Dim rows As DataRow() = m_data.Select(String.Format("(id_ref = {0}) and (rtype = {1})", id_ref, CInt(DblDedupRecType.Regroupé)))
        If rows.Length > 0 Then
            maxScore = 0
            minScore = 100
            so = rRef.GetString("ord_s0")
            rRef("mcount") = rows.Length

            For Each r0 In rows
                r0("mcount") = rows.Length
                r0(StaticSortOrder) = rRef(StaticSortOrder)
                score = m_matcher.CompareRecords(rRef, r0)
                r0("score_ref") = score
                maxScore = Math.Max(maxScore, score)
                minScore = Math.Min(minScore, score)
                r0("ord_s0") = so
                r0("change_nr") = -1
                ' A member with no state gets Aucun, so the state filters and counts always see a
                ' value.
                If r0.IsDBNull("rstate") Then r0("rstate") = DblDedupRecState.Aucun
            Next

            rRef("score_ref_max") = maxScore
            rRef("score_ref_min") = minScore
            rRef("rstate") = DblDedupRecState.Aucun

            For Each r0 In rows
                r0("score_ref_max") = maxScore
                r0("score_ref_min") = minScore
            Next

        Else
            ChangeToSingleRecord(rRef)

        End If
    End Sub

    ''' <summary>
    ''' Makes r its own group (id_ref = id) with no score and zero group columns, and marks it
    ''' pending.
    ''' </summary>
    Private Sub ChangeToSingleRecord(ByVal r As DataRow)
        r("rtype") = DblDedupRecType.Simple
        r("rstate") = DblDedupRecState.Aucun
        r("id_ref") = r("id")
        r("score_ref") = System.DBNull.Value
        r("score_ref_max") = 0
        r("score_ref_min") = 0
        r("mcount") = 0
        r("change_nr") = -1
        r("user_changes") = 1 + trig_lib.NInteger(r("user_changes"))
    End Sub

    ''' <summary>
    ''' Stores all pending rows as one ChangeState change. The text names the record when there is
    ''' one row, and gives the count when there are several.
    ''' </summary>
    Protected Overrides Sub LogChange()
        Dim rows As trig.TDataRow() = CType(m_data.Select("change_nr = -1"), trig.TDataRow())
        If rows Is Nothing Then Exit Sub
        If rows.Length = 0 Then Exit Sub

        Dim changeType As DblDedouChangeType = DblDedouChangeType.ChangeState
        Dim changeDescr As String

        If rows.Length = 1 Then
            changeDescr = String.Format(My.Resources.ddbl_pnt_change_ChangeState_s, trig.TString.FormatDataRecord(m_file.FormatString, rows(0)))
        Else
            changeDescr = String.Format(My.Resources.ddbl_pnt_change_ChangeState, rows.Length)
        End If

        LogChange(changeType, changeDescr, rows)
    End Sub

    ''' <summary>
    ''' Passes Nothing for the rows, so the full overload collects every pending row itself.
    ''' </summary>
    Protected Overloads Sub LogChange(ByVal changeType As DblDedouChangeType, ByVal changeDescr As String)
        LogChange(changeType, changeDescr, Nothing)
    End Sub

    ''' <summary>
    ''' Stores a change in one transaction. It inserts a record into the change table and reads its
    ''' identity. It copies the current ddbl state of the affected rows into the history table under
    ''' that number. It then writes the new values by deleting and re-inserting those ddbl rows. On
    ''' commit the rows carry the new change number and the change is pushed. On failure everything
    ''' is rolled back, the rows stay pending (-1), and the exception propagates.
    ''' </summary>
    Protected Overloads Sub LogChange(ByVal changeType As DblDedouChangeType, ByVal changeDescr As String, ByVal changes As trig.TDataRow())
        Dim ids As New List(Of Integer)
        Dim cn As TDbConnection = m_file.Cn
        Dim f As trig.sql.SqlFormatter = m_file.Cn.SqlFormatter
        Dim cmd As New trig.sql.SqlUpdateCommand
        Dim changeNr As Integer
        Dim changeDate As Date
        Dim drv As TDataRow
        Dim data As DataRow
        Dim filter As String
        Dim ct As DataTable
        Dim t As TDbTransaction
        Dim dc As DataColumn
        Dim newRow As Boolean

        ' In batch mode only BatchUpdate stores anything, so edits build up as pending rows until
        ' SaveChanges.
        If m_batch AndAlso changeType <> DblDedouChangeType.BatchUpdate Then Exit Sub

        If changes Is Nothing Then changes = CType(m_data.Select("change_nr = -1"), trig.TDataRow())
        If changes IsNot Nothing Then
            If changes.Length = 0 Then Exit Sub

            For Each data In changes
                ids.Add(CInt(data("id")))
            Next
            filter = String.Format("id in {0}", f.SqlInClause(ids))

            t = cn.BeginTransaction()
            Try
                ' 1) get a change_nr
                changeDate = DateTime.Now
                cmd.Target = m_file.TableDdblC0
                cmd("date") = changeDate
                cmd("change_type") = CInt(changeType)
                cmd("description") = changeDescr
                m_file.Cn.ExecuteInsertCommand(cmd)
                ' On SQL Server, @@IDENTITY returns the identity value just generated on the
                ' connection, which here is the id of the new change record.
                changeNr = cn.ExecuteScalarInteger("select @@IDENTITY")
                Dim res As New DblDedouChange(changeNr, changeType, changeDate, changeDescr)

                ' 2) log the previous state of the changed records
                cmd.Clear()
                cmd.Target = m_file.TableDdblC1
                cmd("cn") = changeNr

                ' 2a) loop in copying the current ddbl rows to the history table
                For Each data In m_dblt.Select(filter)
                    For Each dc In m_dblt.Columns
                        cmd(dc.ColumnName) = data(dc)
                    Next
                    cn.ExecuteInsertCommand(cmd)
                Next

                ' 2c) copy to ddbl
                For Each drv In changes
                    drv("updated_on") = changeDate
                    drv("change_nr") = changeNr

                    data = m_dblt.Rows.Find(drv("id"))
                    If data Is Nothing Then
                        data = m_dblt.NewRow
                        newRow = True
                    Else
                        newRow = False
                    End If

                    ' Only the columns that ddbl also has are copied from m_data, so the extra
                    ' group columns never reach the database.
                    For Each dc In m_data.Columns
                        If m_dblt.Columns.Contains(dc.ColumnName) Then
                            data(dc.ColumnName) = drv(dc)
                        End If
                    Next

                    If newRow Then
                        m_dblt.Rows.Add(data)
                    End If
                Next

                ' 2d) perform the update on ddbl: note that we delete and re-add the
                ' rows, as there are some limits as to what kind of updates can be performed..
                ct = m_dblt.GetChanges()
                cn.ExecuteNonQuery(String.Format("delete from {0} where {1}", m_file.TableDdbl, filter))
                cmd.Clear()
                cmd.Target = m_file.TableDdbl
                For Each data In ct.Rows
                    ' A row that comes from the datafile without an id_ref is stored as its own
                    ' group.
                    If data.IsNull("id_ref") Then
                        data("id_ref") = data("id")
                    End If
                    For Each dc In ct.Columns
                        cmd(dc.ColumnName) = data(dc)
                    Next
                    cn.ExecuteInsertCommand(cmd)
                Next

                ' 3) go on..
                t.Commit()
                t = Nothing

                m_change_nr = changeNr

                ' Accepted only after the commit, so a rollback in the finally block can still
                ' undo the edits to m_dblt with RejectChanges.
                m_dblt.AcceptChanges()

                ' all ok: track the change
                m_changes.Push(res)

            Finally
                If t IsNot Nothing Then
                    ' error
                    t.Rollback()
                    m_dblt.RejectChanges()
                    For Each drv In changes
                        drv("change_nr") = -1
                    Next
                End If
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns changes unchanged, or all pending rows when it is Nothing.
    ''' </summary>
    Private Function FilterChanges(ByVal changes As trig.TDataRow()) As trig.TDataRow()
        If changes Is Nothing Then
            changes = CType(m_data.Select("change_nr = -1"), trig.TDataRow())
        End If
        Return changes
    End Function

    ''' <summary>
    ''' Builds the change text from the localized resource formats. c counts the moved rows, and the
    ''' group formats add 1 for the reference: two rows joined to a new reference report 3 records.
    ''' Forms ending in _s are used when a single row is involved.
    ''' </summary>
    Private Overloads Function GetChangeDescription(ByVal changeType As DblDedouChangeType, ByVal rows As IEnumerable(Of TDataRow), ByVal ref As TDataRow) As String
        Dim c As Integer = 0
        Dim l As New List(Of TDataRow)
        Dim s As String

        ' enumerate rows and copy them into the l list
        If rows IsNot Nothing Then
            For Each drv As TDataRow In rows
                c += 1
                l.Add(drv)
            Next
        End If

        Select Case changeType
            Case DblDedouChangeType.GroupAsNew
                ' rows: new rows to group; ref: new principal row
                s = String.Format(My.Resources.ddbl_pnt_change_GroupAsNew, c + 1, trig.TString.FormatDataRecord(m_file.FormatString, ref))

            Case DblDedouChangeType.GroupAsExisting
                ' rows: a single existing row; ref: the new principal
                If c = 1 Then
                    s = String.Format(My.Resources.ddbl_pnt_change_GroupAsExisting_s, trig.TString.FormatDataRecord(m_file.FormatString, l(0)), trig.TString.FormatDataRecord(m_file.FormatString, ref))
                Else
                    s = String.Format(My.Resources.ddbl_pnt_change_GroupAsExisting, c + 1, trig.TString.FormatDataRecord(m_file.FormatString, ref))
                End If

            Case DblDedouChangeType.RemoveFromGroup
                ' rows: the rows which are to be ungroup'ed; ref: nothing
                If c = 1 Then
                    s = String.Format(My.Resources.ddbl_pnt_change_RemoveFromGroup_s, trig.TString.FormatDataRecord(m_file.FormatString, l(0)))
                Else
                    s = String.Format(My.Resources.ddbl_pnt_change_RemoveFromGroup, c)
                End If

            Case DblDedouChangeType.SetReference
                ' row: the "reference" row
                s = String.Format(My.Resources.ddbl_pnt_change_SetRef, trig.TString.FormatDataRecord(m_file.FormatString, ref))

            Case DblDedouChangeType.BatchUpdate
                Return String.Empty

            Case Else
                ' An unknown change type produces its enum name followed by "?".
                s = changeType.ToString() & "?"

        End Select
        Return s
    End Function

    ''' <summary>
    ''' Undoes the newest stored change in this session. It runs only if that change is still the
    ''' latest record in the change table; otherwise it returns False without changing anything. In
    ''' one transaction it removes the ddbl rows written by the change, re-inserts their saved state
    ''' from history and deletes the change record. It then reloads all data.
    ''' </summary>
    Public Function UndoLastChange() As Boolean
        ' 0) nothing to do?
        If m_changes.Count = 0 Then Return False

        ' 1) the last change record
        Dim lastChange As DblDedouChange = m_changes.Peek

        ' 2) make sure that the last line in ddbl_c0 is lastChange
        Dim s As String = "select top 1 * from {0} order by id desc"
        s = String.Format(s, m_file.TableDdblC0)
        Dim data As TDataRecord = m_file.Cn.ExecuteRecord(s)

        ' 3) no change?
        If data Is Nothing Then Return False
        If data.GetInteger("id") <> lastChange.Id Then Return False

        Dim t As TDbTransaction = m_file.Cn.BeginTransaction
        Try
            ' 0) delete the rows of the last change from ddbl
            s = "delete from {0} where change_nr = {1}"
            s = String.Format(s, m_file.TableDdbl, lastChange.Id)
            ' Rows that first entered ddbl with this change have no history, so they are not
            ' re-inserted. After the reload they fall back to the values from the datafile.
            t.ExecuteNonQuery(s)

            ' 1) reinsert the original data
            s = "insert into {0} select id, rstate, rtype, id_ref, score_ref, user_changes, change_nr, updated_on from {1} where cn = {2}"
            s = String.Format(s, m_file.TableDdbl, m_file.TableDdblC1, lastChange.Id)
            t.ExecuteNonQuery(s)

            ' 2) remove the lastChange from ddbl_c0
            s = "delete from {0} where id = {1}"
            s = String.Format(s, m_file.TableDdblC0, lastChange.Id)
            t.ExecuteNonQuery(s)

            ' commit, reload, done
            t.Commit()
            t = Nothing
            ReadData()
            ' The change is popped only after the commit and the reload have both succeeded.
            m_changes.Pop()
            Return True

        Finally
            If t IsNot Nothing Then
                t.Rollback()
                t = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Stores every pending row as a single BatchUpdate change with an empty description. This is
    ''' the only change type that LogChange accepts in batch mode.
    ''' </summary>
    Public Sub BatchUpdate()
        LogChange(DblDedouChangeType.BatchUpdate, String.Empty)
    End Sub

#End Region

#Region " create a score report, use only for debugging "

    ''' <summary>
    ''' Compares two records with the matcher and returns a text report: the total score, then the
    ''' values, distance, score and weight of each field. Results without a field are skipped.
    ''' </summary>
    Public Function GetScoreDetails(ByVal tr1 As TDataRow, ByVal tr2 As TDataRow) As String
        Dim c As DblComparerResults() = Nothing
        Dim sb As New System.Text.StringBuilder

        Dim score As Integer = m_matcher.CompareRecords(tr1, tr2, c)

        sb.AppendFormat("Score: {0}%", score)
        sb.AppendLine()
        For Each r1 As DblComparerResults In c
            If r1.field IsNot Nothing Then
                sb.AppendLine()
                sb.AppendFormat("Field: {0}: {1} <-> {2}", r1.field.FieldId, r1.v1, r1.v2)
                sb.AppendLine()
                sb.AppendFormat("   distance: {0}", r1.distance)
                sb.AppendLine()
                sb.AppendFormat("   score: {0}", r1.score)
                sb.AppendLine()
                sb.AppendFormat("   poids: {0}", r1.weight)
                sb.AppendLine()
            End If
        Next

        Return sb.ToString
    End Function
#End Region

End Class
