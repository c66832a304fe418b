' Loads the de-dup state of a file against a reference file into a DataSet. Table "ref" holds one
' parent row per record, and table "dt" holds the same parents (id_ref 0) plus one child row per
' (id, id_ref) match, filled with the matched reference values. The state of the winning child is
' copied to its parent, and CreateView computes per-group counts and sort positions before
' returning a filtered DataView. SaveChanges pushes parent edits down to children and marks them
' with change_nr -1. LogChange then writes them in one transaction: a header row in TableDedupC0,
' a snapshot of the previous rows in TableDedupC1, and a delete and reinsert in TableDedup.
' UndoLastChange restores that snapshot while it is still the newest change, then reloads.
Imports trig
Imports System.Text

Public Class DblDedupPointageWorker
    Inherits DblDedupPointageWorkerBase

    ''' <summary>
    ''' Added to reference columns that have no matching field in the file, so they cannot collide
    ''' with the file's own columns in the merged table.
    ''' </summary>
    Public Const RefColumnSfx As String = "_ref"

    Private m_file As DblDatafile
    Private m_refile As DblDatafile

    ''' <summary>
    ''' When True, LogChange creates a TableDedup row for a marked pair that has none yet; the
    ''' constructor always sets it.
    ''' </summary>
    Private m_canCreateSingleRecords As Boolean
    Private m_idcn As String
    ''' <summary>
    ''' In-memory copy of TableDedup keyed by (id, id_ref); InitStates reads its (id, 0) rows, and
    ''' LogChange edits it and writes its changed rows back.
    ''' </summary>
    Private m_dblt As TDataTable
    ''' <summary>
    ''' Changes committed by this instance, newest on top; an entry is popped only after a
    ''' successful undo.
    ''' </summary>
    Private m_changes As New Stack(Of DblDedouChange)

    Public Sub New(ByVal file As DblDatafile, ByVal refile As DblDatafile)
        MyBase.New(True, False, False)

        m_file = file
        m_refile = refile
        m_canCreateSingleRecords = True
        ' Loading in the constructor means the tables exist before any view is requested.
        ReadData()
    End Sub

    Protected Overrides Sub ReadData()
        Dim sql As New StringBuilder
        Dim dt As TDataTable
        Dim dr As TDataRow
        Dim df, dfr As DblField
        Dim filter As String

        ' The key column serves as ord_s0 for parents and children alike, so a group sorts by its
        ' parent's key.
        m_idcn = m_file.KeyColumnName

        ' lecture du fichier de changements
        '-----------------------------------
        m_dblt = m_file.Cn.ExecuteDataTable(String.Format("select * from {0}", m_file.TableDedup), CommandType.Text, 0)
        ' The composite key is what lets InitStates and LogChange look up a row with Rows.Find.
        m_dblt.Constraints.Add("pk", New DataColumn() {m_dblt.Columns("id"), m_dblt.Columns("id_ref")}, True)

        ' préparation du dataset
        '------------------------
        m_dataset = New DataSet

        ' table des enregistrements du fichier de-dupl (parents)
        '--------------------------------------------------------
        sql.Length = 0
        ' Giving parents id_ref 0 puts them in the same (id, id_ref) key space as children. The
        ' subqueries skip id_ref 0, so mcount and the score bounds describe only real matches.
        sql.AppendFormat("select 0 as id_ref, {0} as ord_s0, d.*", m_idcn)
        sql.AppendFormat(", (select count(*) from {0} as c where c.id = d.id and c.id_ref <> 0) as mcount", m_file.TableDedup)
        sql.AppendFormat(", (select max(score_ref) from {0} as c where c.id = d.id and c.id_ref <> 0) as score_ref_max", m_file.TableDedup)
        sql.AppendFormat(", (select min(score_ref) from {0} as c where c.id = d.id and c.id_ref <> 0) as score_ref_min", m_file.TableDedup)
        sql.AppendFormat(" from {0} as d", m_file.Table)

        ' Once a de-dup date is set, records whose TableDdbl entry is in the Supprimé state are
        ' left out.
        If m_file.DdblDate <> TDateTime.NullDate Then
            filter = " where not exists (select null from {0} where ({0}.id = d.id) and ({0}.rstate = {1}))"
            filter = String.Format(filter, m_file.TableDdbl, CInt(DblDedupRecState.Supprimé))
            sql.Append(filter)
        End If

        dt = m_file.Cn.ExecuteDataTable(sql.ToString)
        dt.TableName = "ref"
        dt.Constraints.Add("pk", New DataColumn() {dt.Columns("id")}, True)
        m_dataset.Tables.Add(dt)

        ' table des changements
        '-----------------------
        m_data = New TDataTable
        m_data.TableName = "dt"
        ' Merging copies the schema and every parent into dt, so each id already has its id_ref 0
        ' row before any child is added.
        m_data.Merge(dt)
        m_data.Constraints.Add("pk", New DataColumn() {m_data.Columns("id"), m_data.Columns("id_ref")}, True)
        m_dataset.Tables.Add(m_data)

        ' definition de la relation fk
        '-----------------------------------
        m_dataset.Relations.Add("fk", dt.Columns("id"), m_data.Columns("id"))

        ' création de la table des enregistrements de-doublonés
        '------------------------------------------------------
        sql.Length = 0
        ' Children are tagged DeDup and take ord_s0 and the per-id counts from their parent
        ' record, so a whole group shares the values used by the group sorts.
        sql.AppendFormat("select {0} as rtype, a.*", CInt(DblDedupRecType.DeDup))
        sql.AppendFormat(", (select {1} from {0} as c where c.id = a.id) as ord_s0", m_file.Table, m_idcn)
        sql.AppendFormat(", (select count(*) from {0} as c where c.id = a.id and c.id_ref <> 0) as mcount", m_file.TableDedup)
        sql.AppendFormat(", (select max(score_ref) from {0} as c where c.id = a.id and c.id_ref <> 0) as score_ref_max", m_file.TableDedup)
        sql.AppendFormat(", (select min(score_ref) from {0} as c where c.id = a.id and c.id_ref <> 0) as score_ref_min", m_file.TableDedup)

        ' A reference field with a field id mapped in the file is aliased to the file's column, so
        ' its value lands beside the parent's value. Otherwise it gets the suffix: an unmapped
        ' column "nom" becomes "nom_ref".
        For Each dfr In m_refile.Champs
            If dfr.FieldId <> DblFieldId.Undefined Then
                df = m_file.ChampId(dfr.FieldId)
            Else
                df = Nothing
            End If

            If df IsNot Nothing Then
                sql.AppendFormat(", rd.{0} as {1}", dfr.ColumnName, df.ColumnName)
            Else
                sql.AppendFormat(", rd.{0} as {0}{1}", dfr.ColumnName, RefColumnSfx)
            End If
        Next

        sql.AppendFormat(" from {0} as a inner join {1} as rd on a.id_ref = rd.id", m_file.TableDedup, m_refile.Table)
        dt = m_file.Cn.ExecuteDataTable(sql.ToString)
        ' Columns that only the child query returns are added to dt, and parents hold null in
        ' them, including rtype.
        m_data.Merge(dt)

        CreateMgmtColumns()

        ' Only parents still have a null rtype. A record with 3 matches (mcount 3) becomes
        ' Doublon, and one with mcount 0 becomes Unique.
        For Each dr In m_data.Rows
            If dr.IsNull("rtype") Then
                If dr.GetInteger("mcount") = 0 Then
                    dr("rtype") = DblDedupRecType.Unique
                Else
                    dr("rtype") = DblDedupRecType.Doublon
                End If
            End If
        Next

        ' States are copied before AcceptChanges so that loaded values count as originals and not
        ' as user edits.
        InitStates(False)

        m_data.AcceptChanges()

        ' The value survives reloads from UndoLastChange; it is read from the highest header id
        ' only while it is zero.
        If m_change_nr = 0 Then
            m_change_nr = m_file.Cn.ExecuteScalarInteger(String.Format("select max(id) from {0}", m_file.TableDedupC0))
        End If
    End Sub

    ''' <summary>
    ''' Called with False after loading to copy child states up to parents, and with True on save to
    ''' push edited parent states down to the winning child.
    ''' </summary>
    Private Sub InitStates(ByVal update As Boolean)
        Dim dr As TDataRow
        Dim dr1 As TDataRow
        Dim dic As New Dictionary(Of Integer, TDataRow)
        Dim dc As DataColumn
        Dim id As Integer
        Dim pk As Object()

        ' déterminer les enfants gagnants
        '---------------------------------
        For Each dr In m_data.Rows
            ' Per id, the first child seen wins; a later child replaces it if it is Supprimé, or
            ' otherwise if its score_ref is higher. Children read as 70 Retenu, 90 Retenu, then 60
            ' Supprimé give 70, then 90, then 60 as the winner.
            If dr.GetInteger("id_ref") <> 0 Then
                id = dr.GetInteger("id")
                dr1 = Nothing

                If Not dic.TryGetValue(id, dr1) Then
                    dic(id) = dr
                ElseIf dr.GetInteger("rstate") = CInt(DblDedupRecState.Supprimé) Then
                    dic(id) = dr
                ElseIf dr.GetInteger("score_ref") > dr1.GetInteger("score_ref") Then
                    dic(id) = dr
                End If
            End If
        Next

        ' copier les valeurs de l'état des enfants gagnants dans les parents
        '--------------------------------------------------------------------
        ReDim pk(1)

        For Each dr In m_data.Rows
            If dr.GetInteger("id_ref") = 0 Then
                id = dr.GetInteger("id")
                dr1 = Nothing
                If dic.TryGetValue(id, dr1) Then
                    If Not update Then
                        dr("rstate") = dr1("rstate")
                    Else
                        ' Parent edits are detected against the originals fixed by AcceptChanges
                        ' in ReadData.
                        If dr.HasItemChanged("rstate") Then
                            dr1("rstate") = dr("rstate")

                            ' mettre le numéro de changement du dédoublonnement à -1 pour 
                            ' forcer la sauvegarde; rejetter le changement pour que le rstate
                            ' soit automatiquement mis à jour à la prochaine sauvegarde du fichier
                            '---------------------------------------------------------------------
                            dr1("change_nr") = -1
                            dr.RejectChanges()
                        End If
                    End If
                ElseIf Not update Then
                    ' A parent with no child takes every TableDedup column from its (id, 0) row
                    ' when one exists; the child query selects a.*, so each of those columns
                    ' exists in dt.
                    pk(0) = id
                    pk(1) = 0
                    dr1 = m_dblt.Rows.Find(pk)

                    If dr1 IsNot Nothing Then
                        For Each dc In m_dblt.Columns
                            dr(dc.ColumnName) = dr1(dc.ColumnName)
                        Next
                    End If
                End If
            End If
        Next
    End Sub

    Public Overrides Sub SaveChanges()
        ' Suspending data events keeps the many row edits of InitStates and LogChange silent, and
        ' Finally resumes them even when the save throws.
        SuspendDataEvents()

        Try
            ' s'assurer que tous les in ont bien un état de dédoublonnement
            '--------------------------------------------------------------
            InitStates(True)

            ' Passing True lets the log run even in batch mode, where the parameterless override
            ' returns at once.
            LogChange(True)
            Reset()
        Finally
            ResumeDataEvents()
        End Try
    End Sub

    Public Overrides Function CanChangeRowState(ByVal r As TDataRow) As Boolean
        ' Only parent rows (Unique or Doublon) may change state; children are DeDup.
        Return (r.GetInteger("rtype") <> CInt(DblDedupRecType.DeDup))
    End Function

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
    ''' The two fixed filters keep parents with at least one deleted row (FichierDoublons) or with
    ''' none (FichierDdbl), sorted by key column then id. All other filters come from PrepareFilter
    ''' and use the chosen order. ResetRsColumns must run before the view is built, since the
    ''' filters and sorts read the columns it fills.
    ''' </summary>
    Public Function CreateView(ByVal f As DblDedupFilter) As DataView
        Dim view As DataView
        Dim filter As String
        Dim sort As String
        Dim rf As DblDedupRecFilter = f.rf
        Dim reset As Boolean

        Select Case rf
            Case DblDedupRecFilter.FichierDoublons
                reset = False
                filter = String.Format("((rtype <> {0}) and ({1} > 0))", CInt(DblDedupRecType.DeDup), RsDeleted)
            Case DblDedupRecFilter.FichierDdbl
                reset = False
                filter = String.Format("((rtype <> {0}) and ({1} = 0))", CInt(DblDedupRecType.DeDup), RsDeleted)
            Case Else
                reset = True
                filter = PrepareFilter(f.rf, f.score, f.text)
        End Select

        If reset Then
            Select Case f.so
                Case DblDedupSortOrder.MaxScore
                    sort = "score_ref_max desc, ord_s0"
                Case DblDedupSortOrder.Matches
                    sort = "mcount desc, ord_s0"
                Case Else
                    sort = "ord_s0"
            End Select

            ' For MaxScore this gives "score_ref_max desc, ord_s0, id, rtype".
            sort = String.Format("{0}, id, rtype", sort)
        Else
            sort = m_idcn & ", id"
        End If

        ResetRsColumns(filter, sort)
        SetInitValues(True)

        If reset Then
            ' The view sorts by the group position computed in ResetRsColumns, so groups keep that
            ' order. Within a group it sorts by rtype, then StaticSortOrder2 (0 for Supprimé, so
            ' deleted rows come first), then highest score.
            sort = String.Format("{0}, rtype, {1}, score_ref desc, {2}, id_ref", StaticSortOrder, StaticSortOrder2, m_idcn)
        End If

        view = New DataView(m_data)
        view.RowFilter = filter
        view.Sort = sort

        Return view
    End Function

    Private Function PrepareFilter(ByVal rf As DblDedupRecFilter, ByVal score As Integer, ByVal filter As String) As String
        Dim rev, flt1 As String
        ' Record-filter terms are joined with OR.
        Dim wb As New sql.SqlWhereStringBuilder(sql.SqlFormatter.SqlServer, " or ")

        If rf = DblDedupRecFilter.Undefined Then
            ' Undefined yields an expression that matches nothing.
            rev = "(0 = 1)"
        Else
            PrepareRecFilter(wb, rf)

            ' Outside batch mode, rows marked for saving or stamped after m_change_nr also match,
            ' so rows just edited stay visible even if they no longer fit the filter.
            If Not m_batch AndAlso Not wb.IsEmpty Then
                wb.Append("(change_nr = -1)")
                wb.Append(String.Format("(change_nr > {0})", m_change_nr))
            End If

            rev = wb.ToString
        End If

        If Not String.IsNullOrEmpty(filter) Then
            ' The text filter is expanded against "parent.{0}", so it tests the parent's columns
            ' through the fk relation.
            flt1 = m_file.PrepareFilterExpression(filter, sql.SqlFormatter.SqlServer, "parent.{0}")

            If String.IsNullOrEmpty(rev) Then
                rev = flt1
            Else
                rev = String.Format("({0}) and ({1})", rev, flt1)
            End If
        End If

        If rf = DblDedupRecFilter.Trouvés OrElse rf = DblDedupRecFilter.Pointés Then
            ' The cap applies only between 1 and 99; a score of 80 adds "score_ref_max <= 80".
            If score > 0 AndAlso score < 100 Then
                flt1 = String.Format("score_ref_max <= {0}", score)

                If String.IsNullOrEmpty(rev) Then
                    rev = flt1
                Else
                    rev = String.Format("({0}) and ({1})", rev, flt1)
                End If
            End If
        End If

        Return rev
    End Function

    Private Sub PrepareRecFilter(ByVal wb As sql.SqlWhereStringBuilder, ByVal rf As DblDedupRecFilter)
        Dim flt As String
        Dim wb1 As New sql.SqlWhereStringBuilder(wb.Fmt, " and ")

        ' A condition is added only when the pair is not fully set. AvecDbl alone gives rtype <>
        ' Unique, while SansDbl alone or neither flag gives rtype = Unique.
        If (rf And (DblDedupRecFilter.AvecDbl Or DblDedupRecFilter.SansDbl)) <> (DblDedupRecFilter.AvecDbl Or DblDedupRecFilter.SansDbl) Then
            If (rf And DblDedupRecFilter.AvecDbl) <> 0 Then
                flt = "(rtype <> {0})"
            Else
                flt = "(rtype = {0})"
            End If

            flt = String.Format(flt, CInt(DblDedupRecType.Unique))
            wb1.Append(flt)
        End If

        ' Likewise, Conservé alone keeps rows with no deleted count, while Supprimé alone or
        ' neither keeps rows with one.
        If (rf And (DblDedupRecFilter.Conservé Or DblDedupRecFilter.Supprimé)) <> (DblDedupRecFilter.Conservé Or DblDedupRecFilter.Supprimé) Then
            If (rf And DblDedupRecFilter.Conservé) <> 0 Then
                flt = "({0} = 0)"
            Else
                flt = "({0} > 0)"
            End If

            flt = String.Format(flt, RsDeleted)
            wb1.Append(flt)
        End If

        If Not wb1.IsEmpty Then
            ' The AND-joined conditions become a single term of the caller's OR list.
            wb.Append(wb1.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Rows of one id must be adjacent in sort, because a group is flushed whenever id changes.
    ''' </summary>
    Private Sub ResetRsColumns(ByVal filter As String, ByVal sort As String)
        Dim change_nr As Integer
        Dim dr As TDataRow
        Dim ldr As New List(Of TDataRow)
        Dim id, curr As Integer
        Dim dltd, rtnd, ntrv As Integer
        Dim rstate As DblDedupRecState
        Dim rs2 As Integer
        Dim rtype As DblDedupRecType
        Dim change_pos As Integer
        Dim en As IEnumerator
        Dim done As Boolean

        ' Calculer pour chaque doublon le nombre d'enfants retenus, supprimes, non traités,
        ' trouver le change # le plus récent ayant terminé le traitement du doublon
        '-----------------------------------------------------------------------------------
        curr = -1
        ' The first pass covers every row regardless of filter, so the counts do not depend on
        ' what is shown.
        en = m_data.Select(String.Empty, sort).GetEnumerator()

        Do
            done = Not en.MoveNext()

            If Not done Then
                dr = CType(en.Current, TDataRow)
                id = dr.GetInteger("id")
                rtype = CType(dr.GetInteger("rtype"), DblDedupRecType)
                rstate = CType(dr.GetInteger("rstate"), DblDedupRecState)
            Else
                dr = Nothing
            End If

            ' The flush also runs at the first row (curr -1) on an empty list, which just resets
            ' the counters, and once more after the last row.
            If done OrElse id <> curr Then
                For Each d As TDataRow In ldr
                    If d.GetInteger("rtype") = DblDedupRecType.Doublon Then
                        ' Only Doublon rows receive the group's change number, and zero is stored
                        ' as null.
                        If change_nr <> 0 Then
                            d("change_nr") = change_nr
                        Else
                            d("change_nr") = DBNull.Value
                        End If
                    End If

                    d(RsDeleted) = dltd
                    d(RsRetained) = rtnd
                    d(RsNull) = ntrv
                Next

                If done Then Exit Do

                ldr.Clear()

                dltd = 0
                rtnd = 0
                ntrv = 0
                change_nr = 0

                curr = id
            End If

            ldr.Add(dr)

            ' Only Unique and Doublon rows are counted, and each count is written into every row
            ' of the group.
            If rtype = DblDedupRecType.Doublon OrElse rtype = DblDedupRecType.Unique Then
                Select Case rstate
                    Case DblDedupRecState.Supprimé
                        dltd += 1
                    Case DblDedupRecState.Retenu
                        rtnd += 1
                    Case Else
                        ntrv += 1
                End Select

                ' Starting from 0, a marker of -1 never wins: values 12 and -1 give 12.
                change_nr = Math.Max(change_nr, dr.GetInteger("change_nr"))
            End If

            If rstate = DblDedupRecState.Supprimé Then
                rs2 = 0
            Else
                rs2 = 1
            End If

            dr(StaticSortOrder2) = rs2
        Loop

        ' Filtered rows get a running group number in sort order; ids 7, 7, 9 give 1, 1, 2. Rows
        ' outside the filter keep their earlier values.
        change_pos = 0
        curr = -1

        For Each dr In m_data.Select(filter, sort)
            id = dr.GetInteger("id")

            If id <> curr Then
                change_pos += 1
                curr = id
            End If

            dr(StaticSortOrder) = change_pos
        Next
    End Sub

    Protected Overrides Sub LogChange()
        ' In batch mode this call does nothing.
        LogChange(False)
    End Sub

    Private Overloads Sub LogChange(ByVal batch As Boolean)
        Dim change_nr As Integer
        Dim change As DblDedouChange
        Dim log As sql.SqlUpdateCommand = New sql.SqlUpdateCommand
        Dim rows() As trig.TDataRow
        Dim updated_on As DateTime
        Dim cn As TDbConnection
        Dim dc As DataColumn
        Dim dr, dr1 As DataRow
        Dim pk() As Object
        Dim t As DataTable
        Dim fmt As sql.SqlFormatter
        Dim tx As TDbTransaction

        ' mise à jour du fichier de changements
        '----------------------------------------
        If m_batch AndAlso Not batch Then
            Return
        End If

        cn = m_file.Cn
        fmt = m_file.Cn.SqlFormatter
        rows = m_data.Select("change_nr=-1")

        If rows IsNot Nothing Then
            ' With no marked rows, no transaction or header is created.
            If rows.Length = 0 Then Return

            Dim sb As New StringBuilder
            Dim dr0 As TDataRow

            For Each dr0 In rows
                If sb.Length > 0 Then sb.Append(" or ")
                ' Rows (5,0) and (5,12) give "(((id=5) and (id_ref=0)) or ((id=5) and
                ' (id_ref=12)))". The same text filters m_dblt in memory and serves as the SQL
                ' delete condition.
                sb.AppendFormat("((id={0}) and (id_ref={1}))", dr0("id"), dr0("id_ref"))
            Next

            sb.Insert(0, "("c)
            sb.Append(")"c)
            Dim sbfl As String = sb.ToString

            tx = cn.BeginTransaction

            Try
                ' obtenir un numéro de changement
                '---------------------------------
                updated_on = DateTime.Now

                log.Target = m_file.TableDedupC0
                log("change_type") = CInt(DblDedouChangeType.Undefined)
                log("date") = updated_on
                m_file.Cn.ExecuteInsertCommand(log)
                ' @@IDENTITY returns the id generated for the header just inserted, which becomes
                ' the change number.
                change_nr = cn.ExecuteScalarInteger("select @@IDENTITY")
                change = New DblDedouChange(change_nr, DblDedouChangeType.Undefined, updated_on, String.Empty)

                ' memoriser les changements au fichier en log.
                '---------------------------------------------
                m_change_nr = change_nr

                log.Clear()
                log.Target = m_file.TableDedupC1
                log("cn") = change_nr

                ' The previous values of the affected rows are copied under this change number
                ' before m_dblt is edited; UndoLastChange reinserts this snapshot.
                For Each dr1 In m_dblt.Select(sbfl)
                    For Each dc In m_dblt.Columns
                        log(dc.ColumnName) = dr1(dc)
                    Next

                    cn.ExecuteInsertCommand(log)
                Next

                ' mettre à jour les valeurs sur le data source (dedupl)
                '-------------------------------------------------------
                ReDim pk(1)

                For Each dr0 In rows
                    dr0("updated_on") = updated_on
                    dr0("change_nr") = change_nr
                    pk(0) = dr0("id")
                    pk(1) = dr0("id_ref")
                    dr = m_dblt.Rows.Find(pk)

                    If dr Is Nothing Then
                        ' A pair with no TableDedup row is created only when allowed; otherwise
                        ' only the dt row is stamped.
                        If m_canCreateSingleRecords Then
                            dr = m_dblt.NewRow
                            dr("id") = pk(0)
                            dr("id_ref") = pk(1)
                            m_dblt.Rows.Add(dr)
                        End If
                    End If

                    If dr IsNot Nothing Then
                        dr("updated_on") = updated_on
                        dr("change_nr") = change_nr
                        dr("rstate") = dr0("rstate")
                    End If
                Next

                ' Changes are taken before the delete. Deleting every affected pair and then
                ' inserting all changed and added rows, with every column, stores them without a
                ' separate update path.
                t = m_dblt.GetChanges
                cn.ExecuteNonQuery(String.Format("delete from {0} where {1}", m_file.TableDedup, sbfl))

                log.Clear()
                log.Target = m_file.TableDedup

                For Each dr In t.Rows
                    For Each dc In t.Columns
                        log(dc.ColumnName) = dr(dc)
                    Next

                    cn.ExecuteInsertCommand(log)
                Next

                tx.Commit()
                ' Clearing tx keeps Finally from rolling back a committed change.
                tx = Nothing
                m_dblt.AcceptChanges()

                m_changes.Push(change)
            Finally
                ' On failure the database is rolled back, the m_dblt edits are discarded and the
                ' rows are marked -1 again so the next save retries them; the exception still
                ' propagates.
                If tx IsNot Nothing Then
                    tx.Rollback()
                    m_dblt.RejectChanges()

                    For Each dr0 In rows
                        dr0("change_nr") = -1
                    Next
                End If
            End Try
        End If
    End Sub

    Public Function UndoLastChange() As Boolean
        Dim lchange As DblDedouChange
        Dim rc As TDataRecord
        Dim sql As String
        Dim tx As TDbTransaction

        If m_changes.Count = 0 Then Return False

        lchange = m_changes.Peek
        sql = "select top 1 * from {0} order by id desc"
        sql = String.Format(sql, m_file.TableDedupC0)
        rc = m_file.Cn.ExecuteRecord(sql)
        If rc Is Nothing Then Return False
        ' Undo runs only while the newest header is this instance's last change; otherwise it
        ' returns False and nothing is touched.
        If rc.GetInteger("id") <> lchange.Id Then Return False

        tx = m_file.Cn.BeginTransaction

        Try
            sql = "delete from {0} where change_nr = {1}"
            ' Deleting by change number also drops pairs first created by this change, since they
            ' have no snapshot to restore.
            sql = String.Format(sql, m_file.TableDedup, lchange.Id)
            tx.ExecuteNonQuery(sql)

            ' The insert has no column list, so TableDedup's columns must be in exactly this
            ' order.
            sql = "insert into {0} select id, id_ref, rstate, score_ref, user_changes, change_nr, updated_on from {1} where cn = {2}"
            sql = String.Format(sql, m_file.TableDedup, m_file.TableDedupC1, lchange.Id)
            tx.ExecuteNonQuery(sql)

            sql = "delete from {0} where id = {1}"
            sql = String.Format(sql, m_file.TableDedupC0, lchange.Id)
            tx.ExecuteNonQuery(sql)

            tx.Commit()
            tx = Nothing

            ' Reloading rebuilds every table from the restored rows, and the entry is popped only
            ' after that succeeds.
            ReadData()
            m_changes.Pop()
            Return True
        Finally
            If tx IsNot Nothing Then
                tx.Rollback()
                tx = Nothing
            End If
        End Try
    End Function
End Class
