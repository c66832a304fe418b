''' <summary>
''' Finds duplicate records inside a single data file and stores them as referent/detail groups.
''' RechercherDoublons builds matcher parameters with the file on both sides. The private
''' constructor runs the matcher at once and sorts the matches, so any returned instance already
''' holds every match. EnregistrerDoublons groups those matches through IndexerDoublons, creates the
''' tables through CréerTables, and inserts one referent row per group followed by one detail row
''' per duplicate.
''' </summary>
Public Class DblDedouMatcher
    Private m_file As DblDatafile
    Private m_sc1 As Integer
    Private m_sc2 As Integer
    Private m_mr As DblMatcherBase
    Private m_matches As List(Of DblMatch)

#Region "Public shared"
    ''' <summary>
    ''' Only sc1 reaches the matcher, as ScoreMin. sc2 is kept for EnregistrerDoublons, where it
    ''' decides which details are marked Pointe.
    ''' </summary>
    Public Shared Function RechercherDoublons(ByVal file As DblDatafile, ByVal fields() As DblFieldId, ByVal sc1 As Integer, ByVal sc2 As Integer, ByVal perfidx As Integer, ByVal cfgid As String, ByVal wh As DblWorkerHelper) As DblDedouMatcher

        Dim p As New DblMatcherParameters
        p.File1 = file
        p.File1SortOrder = DblDedupMatcher.GetSortOrder(file)
        p.File2 = file
        p.ScoreMin = sc1
        p.PerfIndex = perfidx
        p.IgnoreDuplicates = False
        p.ConfigId = cfgid
        p.Fields = fields

        Dim sField As String = My.Settings.debugDdblIds

        ' A non-empty debugDdblIds setting is split into integers and passed as IncludeIds. An
        ' empty setting leaves IncludeIds unset.
        If Not String.IsNullOrEmpty(sField) Then
            p.IncludeIds = trig.TString.SplitIntoIntegerArray(sField)
        End If

        Dim dm As New DblDedouMatcher(p, wh, sc1, sc2)
        ' The constructor has already run the whole match, so cancellation is checked only once it
        ' returns. Returning Nothing tells the caller to stop.
        If wh IsNot Nothing Then
            If wh.CancellationPending = True Then
                Return Nothing
            End If
        End If

        Return dm

    End Function

#End Region
    Private Sub New(ByVal param As DblMatcherParameters, ByVal wh As DblWorkerHelper, ByVal sc1 As Integer, ByVal sc2 As Integer)
        m_file = param.File1
        m_sc1 = sc1
        m_sc2 = sc2

        m_mr = m_file.Projet.Ctrl.CreateMatcher(param)
        m_matches = m_mr.Run(wh)
        ' IndexerDoublons depends on this order because it starts a new detail list whenever id1
        ' changes between consecutive matches.
        m_matches.Sort()

    End Sub


    ''' <summary>
    ''' Writes referent rows first, then detail rows, into TableDdbl, using the matches gathered at
    ''' construction.
    ''' </summary>
    Friend Sub EnregistrerDoublons()

        Dim matches As New List(Of DblMatch)
        Dim ddbls As New Dictionary(Of Integer, List(Of DdblItem))
        Dim items As New List(Of DdblItem)
        Dim dblItems As New List(Of DdblItem)
        Dim inserted As New Dictionary(Of Integer, DBNull)

        Dim idref As Integer

        ' récupérer les ids référents
        ddbls = IndexerDoublons()

        ' créer un liste de doublons
        For Each idref In ddbls.Keys
            ' Flattens all groups into one list, and each item keeps the id_ref that links it to
            ' its referent.
            items.AddRange(ddbls(idref))
        Next idref

        ' Tracing is off during the bulk inserts, and its previous state is restored in Finally
        ' even if an insert throws.
        Dim db As Boolean = trig.TDbConnection.Trace.Disable

        Try


            CréerTables()

            Dim di As New trig.sql.SqlUpdateCommand
            Dim detaili As DdblItem

            di.Target = m_file.TableDdbl

            ' insert the referent
            For Each detaili In items
                ' Many details share one id_ref, so inserted gives each referent exactly one row,
                ' with its own id as id_ref and no score.
                If Not inserted.ContainsKey(detaili.id_ref) Then
                    inserted.Add(detaili.id_ref, DBNull.Value)

                    di("id") = detaili.id_ref
                    di("rtype") = DblDedupRecType.Referent
                    di("rstate") = DblDedupRecState.NonPointe
                    di("id_ref") = detaili.id_ref
                    di("score_ref") = Nothing
                    m_file.Cn.ExecuteInsertCommand(di)

                End If
            Next detaili

            ' insert the detail
            For Each detaili In items

                ' The same command object is reused, and every column is reassigned before each
                ' insert.
                di("id") = detaili.id
                di("rtype") = DblDedupRecType.Detail

                ' Example: with m_sc2 = 90, a detail scored 92 is stored as Pointe and one scored
                ' 85 as NonPointe.
                If (detaili.score_ref >= m_sc2) Then
                    di("rstate") = DblDedupRecState.Pointe
                Else
                    di("rstate") = DblDedupRecState.NonPointe
                End If

                di("id_ref") = detaili.id_ref
                di("score_ref") = detaili.score_ref
                m_file.Cn.ExecuteInsertCommand(di)

            Next detaili

        Finally
            trig.TDbConnection.Trace.Enable(db)

        End Try
    End Sub


    ''' <summary>
    ''' One duplicate: its record id, the referent it belongs to, and its match score against that
    ''' referent.
    ''' </summary>
    Private Class DdblItem
        Public id As Integer
        Public id_ref As Integer
        Public score_ref As Integer
    End Class

    ''' <summary>
    ''' Builds a map from referent id to detail list out of the sorted matches. A record becomes a
    ''' detail the first time it appears as id2, and after that it is never attached again or used
    ''' as a referent. Example: matches (1,2), (1,3), (2,3) give {1: [2, 3]}, and (2,3) is skipped
    ''' because 2 is already a detail.
    ''' </summary>
    Private Function IndexerDoublons() As Dictionary(Of Integer, List(Of DdblItem))

        Dim detaili As DblMatch
        Dim di As DdblItem

        Dim item As DdblItem
        Dim items As List(Of DdblItem) = Nothing

        Dim id As Integer
        Dim inserted As New Dictionary(Of Integer, DBNull)
        Dim referents As New Dictionary(Of Integer, List(Of DdblItem))
        Dim detaili_ref As New List(Of DdblItem)


        Dim id_ref As Integer = 0

        For Each detaili In m_matches

            ' The list for a new id1 is created and registered only when a usable match for it is
            ' found.
            If detaili.id1 <> id_ref Then items = Nothing
            id_ref = detaili.id1

            If inserted.ContainsKey(id_ref) Then Continue For


            id = detaili.id2
            If inserted.ContainsKey(id) Then Continue For
            If referents.ContainsKey(id) Then Continue For

            di = New DdblItem
            di.id_ref = id_ref
            di.id = id
            di.score_ref = detaili.score

            ' Claims id so that no later match can attach it to another referent.
            inserted.Add(id, DBNull.Value)


            If items Is Nothing Then
                items = New List(Of DdblItem)
                referents.Add(id_ref, items)
            End If

            ' optimisation pour éviter de balader la liste
            If Not referents.ContainsKey(id) Then
                items.Add(di)
                Continue For
            End If


            ' Otherwise the code collects di plus, transitively, the details of every referent
            ' reached. Items appended during the walk are visited too, because Count is read on
            ' each pass.
            detaili_ref.Clear()
            detaili_ref.Add(di)


            Dim i As Integer = 0
            Do While i < detaili_ref.Count

                item = detaili_ref(i)

                ' do we have any referent in this list

                If referents.ContainsKey(item.id) Then
                    detaili_ref.AddRange(referents(item.id))
                End If

                i += 1
            Loop

            items.AddRange(detaili_ref)

            ' inclure les enregistrements multiplians avec les 
            ' déjà insérés

            For Each item In detaili_ref
                ' Groups absorbed here are removed from referents so their details are listed
                ' under id_ref only.
                If item.id_ref = id_ref Then Continue For
                If Not referents.ContainsKey(item.id_ref) Then Continue For
                referents.Remove(item.id_ref)

            Next item

            'recopier l'id_ref 
            For Each item In detaili_ref
                ' Every collected item, including those taken from absorbed groups, now points at
                ' the current referent.
                item.id_ref = id_ref
            Next item


        Next detaili

        Return referents
    End Function


#Region "Création des tableaux"

    ''' <summary>
    ''' Must run before the inserts. It creates the dedup table with indexes on id_ref and rtype,
    ''' the change table TableDdblC0, and the log table TableDdblC1. For example, a table T gets an
    ''' index named T_iref.
    ''' </summary>
    Private Sub CréerTables()

        Dim fields As New List(Of DblDbFieldDef)
        Dim s As String


        Dim table As String = m_file.TableDdbl

        CréerTableDbl(table, False)

        s = "create index {0}_iref on {0} (id_ref)"
        s = String.Format(s, table)
        m_file.Cn.ExecuteNonQuery(s)

        s = "create index {0}_itype on {0} (rtype)"
        s = String.Format(s, table)
        m_file.Cn.ExecuteNonQuery(s)

        table = m_file.TableDdblC0

        fields.Add(New DblDbFieldDef("date", TypeCode.DateTime, False))
        fields.Add(New DblDbFieldDef("change_type", TypeCode.Int32, False))
        fields.Add(New DblDbFieldDef("description", 255, True))

        m_file.Db.CreateTableWithId(table, fields.ToArray)

        table = m_file.TableDdblC1
        CréerTableDbl(table, True)

    End Sub

    ''' <summary>
    ''' Column layout shared by the dedup table and its log. With log set, a cn column is added and
    ''' the key becomes (cn, id) instead of id alone.
    ''' </summary>
    Private Sub CréerTableDbl(ByVal table As String, ByVal log As Boolean)

        Dim fields As New List(Of DblDbFieldDef)
        Dim keys() As String

        If log Then
            fields.Add(New DblDbFieldDef("cn", TypeCode.Int32, False))
        End If

        fields.Add(New DblDbFieldDef("id", TypeCode.Int32, False))
        fields.Add(New DblDbFieldDef("rstate", TypeCode.Int32, False))
        fields.Add(New DblDbFieldDef("rtype", TypeCode.Int32, False))
        fields.Add(New DblDbFieldDef("id_ref", TypeCode.Int32, False))

        ' Nullable because referent rows store no score.
        fields.Add(New DblDbFieldDef("score_ref", TypeCode.Double, True))

        fields.Add(New DblDbFieldDef("user_changes", TypeCode.Int32, True))
        fields.Add(New DblDbFieldDef("change_nr", TypeCode.Int32, True))
        fields.Add(New DblDbFieldDef("updated_on", TypeCode.DateTime, True))

        If log Then
            keys = New String() {"cn", "id"}
        Else
            keys = New String() {"id"}
        End If

        m_file.Db.CreateTable(table, fields.ToArray, keys)

    End Sub
#End Region

End Class
