' Finds likely duplicates of one data file's records in a reference file and stores the resulting
' pairs in the file's dedup tables. RechercherDoublons builds the matcher parameters, including a
' sort order from GetSortOrder, and the constructor runs the project's matcher at once, keeping
' its match list. EnregistrerAssociations must be called afterwards: it sorts the pairs, creates
' the dedup and change tables, then inserts one row per pair inside a single transaction. Each
' record's state comes from its best score compared with the second threshold.
Option Explicit On 
Option Strict On

Imports trig
Imports trig.sql

Imports System.Text

Public Class DblDedupMatcher
#Region "Données internes"
    Private m_file As DblDatafile
    Private m_sc1 As Integer
    Private m_sc2 As Integer
    Private m_mr As DblMatcherBase
    Private m_matches As List(Of DblMatch)
#End Region

    ''' <summary>
    ''' Returns Nothing when the worker was cancelled while matching, so callers must check before
    ''' saving anything.
    ''' </summary>
    Public Shared Function RechercherDoublons(ByVal file As DblDatafile, _
                                              ByVal fields As DblFieldId(), _
                                              ByVal refile As DblDatafile, _
                                              ByVal sc1 As Integer, _
                                              ByVal sc2 As Integer, _
                                              ByVal perfidx As Integer, _
                                              ByVal cfgid As String, _
                                              ByVal wh As DblWorkerHelper) As DblDedupMatcher
        Dim p As New DblMatcherParameters
        p.File1 = file
        ' The first file is read in the order given by GetSortOrder, so better-identified records
        ' are presented first.
        p.File1SortOrder = GetSortOrder(file)
        p.File2 = refile
        p.ScoreMin = sc1
        p.PerfIndex = perfidx
        p.IgnoreDuplicates = True
        p.ConfigId = cfgid
        p.Fields = fields

        Dim m As New DblDedupMatcher(p, wh, sc1, sc2)
        If (Not wh Is Nothing) AndAlso (wh.CancellationPending) Then Return Nothing
        Return m
    End Function

    ''' <summary>
    ''' Builds an SQL order-by fragment. Boolean-like fields come first, ascending, each as a 0/1
    ''' expression. Then comes the descending sum of 0/1 "is filled" flags over the identified
    ''' fields, then id. For example, with no boolean fields and two identified fields A and B, the
    ''' result is "(fa+fb) desc,id", where fa and fb are 1 when the column holds a value. This puts
    ''' records with more filled fields first. If there are neither boolean nor identified fields,
    ''' the result is empty and id is not added.
    ''' </summary>
    Public Shared Function GetSortOrder(ByVal file As DblDatafile) As String
        Dim sb As New StringBuilder

        Dim fmt As SqlFormatter = file.SqlFormatter
        ' AppendFormat later uses this result as a format string with each column name, so it must
        ' still hold a {0} placeholder. A blank, space, dot or dash counts as not identified.
        Dim fmt_identifié As String = _
                fmt.SqlIIf("({{0}} is null) or (ltrim(rtrim({{0}})) in ('', ' ', '.', '-'))", _
                           "0", "1")

        'critères accordés sur les champs définis comme booléens
        SetBooleanSortOrder(sb, file.ChampId(DblFieldId.DIsCompany), fmt)
        SetBooleanSortOrder(sb, file.ChampId(DblFieldId.DIsIndividual), fmt)

        If (sb.Length <> 0) Then sb.Append(","c)

        '
        'critères en ordre décroissant d'identification
        '
        Dim cpt As Integer = 0
        For Each champs As DblField In file.ChampsIdentifiés
            Select Case champs.FieldId
                ' The record number and the two boolean fields are left out of the identification
                ' sum. The boolean fields already sort on their own above.
                Case DblFieldId.DNoDb, DblFieldId.DIsCompany, DblFieldId.DIsIndividual
                    'ne pas traiter ces champs ici

                Case Else
                    If (cpt = 0) Then
                        sb.Append("("c)
                    Else
                        sb.Append("+"c)
                    End If

                    If (champs.Type = DblFieldDatatype.String) Then
                        sb.AppendFormat(fmt_identifié, champs.ColumnName)
                    Else
                        ' Non-string columns count as identified whenever they are not null.
                        sb.AppendFormat(fmt.SqlIIf("{0} is null", "0", "1", champs.ColumnName))
                    End If
                    cpt += 1

            End Select
        Next

        If (cpt > 0) Then
            sb.Append(") desc")
        End If

        'ajouter l'id pour avoir un ordre fixe
        If (sb.Length > 0) Then
            If (cpt > 0) Then sb.Append(","c)
            sb.Append("id")
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' A missing field adds nothing. Numeric and boolean fields map null or zero to 0. Other types
    ''' map only null to 0. With no direction given, SQL sorts ascending, so records without the
    ''' flag come first.
    ''' </summary>
    Private Shared Sub SetBooleanSortOrder(ByVal so As StringBuilder, ByVal fld As DblField, ByVal fmt As SqlFormatter)
        If (fld Is Nothing) Then Return
        If (so.Length <> 0) Then so.Append(","c)
        Select Case fld.Type
            Case DblFieldDatatype.Number, DblFieldDatatype.Boolean
                so.AppendFormat(fmt.SqlIIf("({0} is null) or ({0} = 0)", "0", "1", fld.ColumnName))

            Case Else
                so.AppendFormat(fmt.SqlIIf("{0} is null", "0", "1", fld.ColumnName))
        End Select
    End Sub

    ''' <summary>
    ''' All the matching work happens here, so building an instance is the expensive step and may be
    ''' cut short by cancellation through wh.
    ''' </summary>
    Protected Sub New(ByVal param As DblMatcherParameters, ByVal wh As DblWorkerHelper, ByVal sc1 As Integer, ByVal sc2 As Integer)
        m_file = param.File1
        m_sc1 = sc1
        m_sc2 = sc2
        m_mr = m_file.Projet.Ctrl.CreateMatcher(param)
        m_matches = m_mr.Run(wh)
    End Sub

    '
    ' cette structure est utile pour stocker temporairement
    ' les associations pour les trier ensuite
    '
    Private Structure DedupMatch
        Implements IComparable(Of DedupMatch)

        Public id As Integer
        Public id_ref As Integer
        Public score_ref As Integer

        Public Sub New(ByVal id As Integer, ByVal id_ref As Integer, ByVal score_ref As Integer)
            Me.id = id
            Me.id_ref = id_ref
            Me.score_ref = score_ref
        End Sub

        ''' <summary>
        ''' Ascending by id, then descending by score. For example, (5,9,80), (5,7,95), (3,2,60)
        ''' sort to (3,2,60), (5,7,95), (5,9,80).
        ''' </summary>
        Public Function CompareTo(ByVal other As DedupMatch) As Integer Implements IComparable(Of DedupMatch).CompareTo
            Dim cmp As Integer = id - other.id
            If (cmp = 0) Then
                cmp = other.score_ref - score_ref
            End If
            Return cmp
        End Function
    End Structure

    Friend Sub EnregistrerAssociations()
        Dim dma As New List(Of DedupMatch)

        For Each m As DblMatch In m_matches
            dma.Add(New DedupMatch(m.id1, m.id2, m.score))
        Next

        dma.Sort()

        ' The tables are created before the transaction opens, so they stay even if the inserts
        ' are rolled back.
        CréerTables()

        ' One command is reused for every row. Each pass sets rstate, id, id_ref and score_ref, so
        ' no value carries over from the previous pair.
        Dim cmdMatch As New SqlUpdateCommand
        cmdMatch.Target = m_file.TableDedup

        Dim tracing As Boolean
        Dim tr As TDbTransaction = m_file.Cn.BeginTransaction
        Try
            ' Tracing is switched off during the bulk inserts and restored afterwards. The Finally
            ' block restores it too if an insert throws.
            tracing = TDbConnection.Trace.Disable

            ' -1 makes the first pair always start a new record.
            Dim prevId As Integer = -1
            Dim recState As DblDedupRecState
            For Each dm As DedupMatch In dma
                ' Only the first, best-scored row of a record decides its state. With sc2 = 90,
                ' record 5 gives 95 → awaiting_validation and 80 → potential_duplicate, while
                ' record 3 at 60 → keep.
                If (prevId <> dm.id) Then
                    If (dm.score_ref >= m_sc2) Then
                        'cet enregistrement a un correspondant sûr dans la base de références
                        cmdMatch("rstate") = DblDedupRecState.awaiting_validation
                        recState = DblDedupRecState.potential_duplicate
                    Else
                        'cet enregistrement n'a pas de doublon sûr trouvé, on devra le traiter
                        cmdMatch.Item("rstate") = DblDedupRecState.keep
                        recState = DblDedupRecState.keep
                    End If

                    prevId = dm.id
                Else
                    'c'est un doublon possible supplémentaire
                    cmdMatch.Item("rstate") = recState
                End If
                cmdMatch("id") = dm.id
                cmdMatch("id_ref") = dm.id_ref
                cmdMatch("score_ref") = dm.score_ref
                m_file.Cn.ExecuteInsertCommand(cmdMatch)
            Next

            TDbConnection.Trace.Enable(tracing)

            tr.Commit()
            ' Clearing tr after Commit stops the Finally block from rolling back a committed
            ' transaction.
            tr = Nothing

        Finally
            TDbConnection.Trace.Enable(tracing)

            If (tr IsNot Nothing) Then tr.Rollback()
        End Try
    End Sub

    Private Sub CréerTables()
        Dim fields As New List(Of DblDbFieldDef)

        Dim table As String = m_file.TableDedup
        ' The main dedup table has no cn column. Its key (id, id_ref) allows each record/reference
        ' pair only once.
        CréerTableDbl(m_file.TableDedup, False)

        Dim sql As String

        ' Indexing id_ref speeds up lookups from the reference-file side.
        sql = "create index {0}_iref on {0} (id_ref)"
        sql = String.Format(sql, table)
        m_file.Cn.ExecuteNonQuery(sql)

        ' The C0 table gets a generated id plus a date, a change type and an optional description
        ' of up to 255 characters.
        table = m_file.TableDedupC0
        fields.Add(New DblDbFieldDef("date", TypeCode.DateTime, False))
        fields.Add(New DblDbFieldDef("change_type", TypeCode.Int32, False))
        fields.Add(New DblDbFieldDef("description", 255, True))
        m_file.Db.CreateTableWithId(table, fields.ToArray)

        CréerTableDbl(m_file.TableDedupC1, True)
    End Sub

    ''' <summary>
    ''' With log set, a cn column is added and leads the primary key, so the same pair can appear
    ''' once per cn value. Otherwise the key is (id, id_ref).
    ''' </summary>
    Private Sub CréerTableDbl(ByVal table As String, ByVal log As Boolean)
        Dim fields As New List(Of DblDbFieldDef)

        If log Then fields.Add(New DblDbFieldDef("cn", TypeCode.Int32, False))

        fields.Add(New DblDbFieldDef("id", TypeCode.Int32, False))
        fields.Add(New DblDbFieldDef("id_ref", TypeCode.Int32, False))
        fields.Add(New DblDbFieldDef("rstate", TypeCode.Int32, False))

        fields.Add(New DblDbFieldDef("score_ref", TypeCode.Double, True))
        fields.Add(New DblDbFieldDef("user_changes", TypeCode.Int32, True))
        fields.Add(New DblDbFieldDef("change_nr", TypeCode.Int32, True))
        fields.Add(New DblDbFieldDef("updated_on", TypeCode.DateTime, True))

        Dim pk As String()
        If log Then
            pk = New String() {"cn", "id", "id_ref"}
        Else
            pk = New String() {"id", "id_ref"}
        End If

        m_file.Db.CreateTable(table, fields.ToArray, pk)
    End Sub

End Class
