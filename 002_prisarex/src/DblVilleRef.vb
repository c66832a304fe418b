' Holds an in-memory list of communes read from the project's dbl_ref_communes_insee table and
' answers exact, LIKE and approximate name searches as ordered DblVille lists. CheckForUpdate
' compares a version setting in the template database with the project's copy and, when asked,
' replaces the project table inside one transaction. The approximate search combines a
' whole-string and a token-based Levenshtein distance on normalized names. DblVilleSearchParam
' carries the query and a Cancelled flag that the search loops poll, returning Nothing once it is
' set. The two comparers order results on department match first.
Imports trig
Imports trig.sql

Public Class DblVille
    Private m_nom As String
    Private m_dep As String
    Private m_depcp As String

    Private m_str As DblMatcherString

    Public Sub New(ByVal nom As String, ByVal dep As String)
        m_nom = nom
        m_dep = dep
        ' DeptCP is the department in its comparison form: the codes 2A and 2B both become "20",
        ' and a department of fewer than two characters leaves DeptCP Nothing.
        If Not String.IsNullOrEmpty(m_dep) AndAlso m_dep.Length > 1 Then
            m_depcp = m_dep
            Select Case m_depcp.ToUpper()
                Case "2A", "2B"
                    m_depcp = "20"
            End Select
        End If
    End Sub
    Friend Sub New(ByVal s As DblMatcherString, ByVal dep As String)
        ' The raw text of the normalizer result becomes Nom, while the full object is kept so
        ' SelectApprox can reach its normalized form and tokens.
        Me.New(s.raw, dep)
        m_str = s
    End Sub
    Public ReadOnly Property Nom() As String
        Get
            Return m_nom
        End Get
    End Property
    Public ReadOnly Property Dept() As String
        Get
            Return m_dep
        End Get
    End Property
    Public ReadOnly Property DeptCP() As String
        Get
            Return m_depcp
        End Get
    End Property
    Friend ReadOnly Property Str() As DblMatcherString
        Get
            Return m_str
        End Get
    End Property
End Class
''' <summary>
''' Pairs a commune with its computed distance so the approximate comparer can sort on distance
''' before name.
''' </summary>
Friend Class DblVilleMatch
    Private m_ville As DblVille
    Private m_dist As Integer

    Public Sub New(ByVal v As DblVille, ByVal dist As Integer)
        m_ville = v
        m_dist = dist
    End Sub
    Public ReadOnly Property Ville() As DblVille
        Get
            Return m_ville
        End Get
    End Property
    Public ReadOnly Property Dist() As Integer
        Get
            Return m_dist
        End Get
    End Property
End Class
Public Class DblVilleRef
    ''' <summary>
    ''' The settings key whose integer value versions the communes table, in both the template and
    ''' the project.
    ''' </summary>
    Friend Const VersionKey = "dbl_ref_communes_insee.version"

    Private m_prj As DblProjet
    Private m_villes As TDataTable
    Private m_norm As DblNormalizer

    '------------------------------------------------------------------------
    '   Init
    '------------------------------------------------------------------------
    Public Shared Function CheckForUpdate( _
                ByVal prj As DblProjet, ByVal update As Boolean, _
                ByRef updver As Integer _
            ) As Boolean
        'verif pas atomic (mais bon, ca devrait t'etre, donc bien release le com avant d'appeler)

        Dim tpl = DblController.GetTemplateDatabaseLocation()
        Dim cn = trig.TDbOleDbJetConnection.OpenOleDbJetConnection(tpl, trig.TDbOleDbJetConnection.JetOpenMode.[ReadOnly])
        Dim tx As TDbTransaction = Nothing
        Try
            Dim sNew = New DblSettings(cn, 0)

            ' A missing key reads as 0 on either side, so a template carrying any positive version
            ' counts as newer than a project with none.
            Dim hv = prj.Settings.GetInteger(VersionKey)
            updver = sNew.GetInteger(VersionKey)
            ' An up-to-date project returns False without touching any table. The check-only mode
            ' returns True to mean that an update is available, and updver is filled in both
            ' cases.
            If hv >= updver Then Return False 'on update le ref que si necessaire
            If Not update Then Return True

            cn.Close()
            ' The delete and the reload share one transaction, so the table is either fully
            ' replaced or left as it was.
            tx = prj.Cn.BeginTransaction()
            Dim rd = cn.ExecuteReader("select * from [dbl_ref_communes_insee]")
            Dim sql = "delete from [dbl_ref_communes_insee]"
            tx.ExecuteNonQuery(sql)
            prj.Db.LoadTable(rd, "dbl_ref_communes_insee")
            prj.NotifierUpdateRéférentielVilles(updver)
            tx.Commit()
            ' Clearing tx after the commit stops the Finally block from rolling back a committed
            ' transaction.
            tx = Nothing
            Return True
        Finally
            ' tx is still set only when something failed between BeginTransaction and Commit, so
            ' the rollback undoes the partial delete and reload.
            If Not tx Is Nothing Then
                tx.Rollback()
                tx = Nothing
            End If
            If Not cn Is Nothing Then
                cn.Close()
                cn.Dispose()
            End If
        End Try
    End Function

    Public Sub New(ByVal prj As DblProjet)
        m_prj = prj
        ' Column K holds the name for DataTable.Select filters, and column V holds the DblVille
        ' object that the searches return.
        m_villes = New TDataTable
        m_villes.Columns.Add(New DataColumn("K", GetType(String)))
        m_villes.Columns.Add(New DataColumn("V", GetType(DblVille)))
        m_norm = New DblNormalizer(prj, False)
        Me.Actualiser()
    End Sub
    Public Sub Actualiser()
        ' Clearing first lets Actualiser be called again after an update without duplicating rows.
        m_villes.Clear()
        Dim sqls As String = "select NOM, DEP from [{0}]"
        sqls = String.Format(sqls, "dbl_ref_communes_insee")
        Dim rd = m_prj.Cn.ExecuteReader(sqls)
        Try
            While rd.Read
                Dim nom = rd.GetString("NOM")
                Dim dep = rd.GetString("DEP")
                ' Each name goes through the same normalizer used for queries, so K holds the Nom
                ' of the normalized result.
                Dim v As New DblVille(m_norm.GetString(nom, True), dep)
                Dim dr = m_villes.NewRow
                dr("K") = v.Nom
                dr("V") = v
                m_villes.Rows.Add(dr)
            End While
        Finally
            rd.Close()
        End Try
    End Sub

    '------------------------------------------------------------------------
    '   Utils
    '------------------------------------------------------------------------
    Public Function VérifierCodePostal(ByVal cp As String) As Boolean
        cp = trig_lib.NStr(cp).Trim()
        ' Only five digits are accepted: " 75001 " passes after trimming, while "7500" or "750O1"
        ' fail.
        If cp.Length <> 5 Then Return False
        Return TString.IsInteger(cp)
    End Function
    Private Function SelectInternal(ByVal flt As String, ByVal p As DblVilleSearchParam) As List(Of DblVille)
        Dim V As New List(Of DblVille)
        ' Cancellation returns Nothing rather than an empty list, so callers can tell a cancelled
        ' search from one with no results.
        If Not p Is Nothing AndAlso p.Cancelled Then Return Nothing
        Dim L As DataRow() = m_villes.Select(flt)

        For Each dr As TDataRow In L
            V.Add(DirectCast(dr("V"), DblVille))
            If Not p Is Nothing AndAlso p.Cancelled Then Return Nothing
        Next
        Return V
    End Function

    Public Function [Select](ByVal nom As String) As List(Of DblVille)
        ' This is an exact match on K, and nom is not normalized here, so it must already be in
        ' K's form.
        Dim filter = String.Format("K = {0}", SqlFormatter.SqlServer.SqlStr(nom))
        Return SelectInternal(filter, Nothing)
    End Function
    Public Function SelectLike(ByVal p As DblVilleSearchParam) As List(Of DblVille)
        Dim V As New List(Of DblVille)
        Dim filter = String.Format("K like {0}", SqlFormatter.SqlServer.SqlLike(p.Nom, True))
        ' SelectInternal returns Nothing when cancelled; the check below returns before V is
        ' sorted.
        V = Me.SelectInternal(filter, p)
        If p.Cancelled Then Return Nothing
        ' The result is ordered by DblVilleRefCmpLike ranking: same department and starting with
        ' the query first, then alphabetical order.
        V.Sort(New DblVilleRefCmpLike(p.Nom, p.Dept))
        If p.Cancelled Then Return Nothing
        Return V
    End Function
    Public Function SelectLike(ByVal nom As String, ByVal dept As String) As List(Of DblVille)
        Return SelectLike(New DblVilleSearchParam(nom, dept, 0))
    End Function
    Public Function SelectApprox(ByVal p As DblVilleSearchParam) As List(Of DblVille)
        Dim M As New List(Of DblVilleMatch)
        Dim lev As New TLevenshteinDistance(False, False)
        Dim str = m_norm.GetString(p.Nom, True)
        For Each dr As TDataRow In m_villes.Rows()
            Dim v = DirectCast(dr("V"), DblVille)
            Dim vstr = v.Str
            ' Every stored commune is scanned: first the whole-string distance between normalized
            ' forms is computed.
            Dim dist = lev.CalcDistance(vstr.norm, str.norm)
            'le mtk pourrait évidemment ne jamais être effectué si l'on connaissait
            'le "seuil" correspondant à la distance approximative renvoyée par l'algo
            '"deux-phases". Ceci est le cas pour les paramètres 1,1,1 mais plus
            'pour les autres combinaisons (ex: 2,1,1 ou 1,2,1...). Non recherché
            'pour l'instant.
            Dim tok1 = vstr.tokens
            Dim tok2 = str.tokens
            ' The token distance is tried only when at least one side has tokens; a side without
            ' tokens becomes one token holding its whole normalized string.
            If Not tok1 Is Nothing OrElse Not tok2 Is Nothing Then
                'on ne peut mtk si un des deux tok est null
                If tok1 Is Nothing Then tok1 = New String() {vstr.norm}
                If tok2 Is Nothing Then tok2 = New String() {str.norm}
                ' The smaller distance wins. For example, with MaxDist 2, a whole-string distance
                ' of 5 and a token distance of 1, the commune is kept with distance 1.
                dist = Math.Min(dist, lev.CalcMtkDistance(tok1, tok2, p.MaxDist))
            End If

            ' Entries above MaxDist are dropped, so MaxDist 0 keeps only communes whose best
            ' distance is 0.
            If dist <= p.MaxDist Then M.Add(New DblVilleMatch(v, dist))
            If p.Cancelled Then Return Nothing
        Next
        ' The matches are sorted with their distances, then reduced to plain DblVille objects in
        ' that order.
        M.Sort(New DblVilleRefCmpApprox(p.Nom, p.Dept))
        If p.Cancelled Then Return Nothing
        Dim l As New List(Of DblVille)
        For Each vm In M
            l.Add(vm.Ville)
        Next
        Return l
    End Function
    Public Function SelectApprox(ByVal nom As String, ByVal dept As String, ByVal dmax As Integer) As List(Of DblVille)
        Return SelectApprox(New DblVilleSearchParam(nom, dept, dmax))
    End Function
End Class
Friend Class DblVilleRefCmpApprox
    Inherits DblVilleRefCmpLike
    Implements Generic.IComparer(Of DblVilleMatch)

    Public Sub New(ByVal nom As String, ByVal dep As String)
        MyBase.New(nom, dep)
    End Sub
    Public Shadows Function Compare(ByVal x As DblVilleMatch, ByVal y As DblVilleMatch) As Integer Implements Collections.Generic.IComparer(Of DblVilleMatch).Compare
        'deux premiers criteres: distance ortho et departement
        'puis tri classique
        Dim r As Integer
        ' Department match is tested against DeptCP, so a commune whose DeptCP equals the search
        ' department sorts before one that does not, whatever their distances.
        Dim xdep = (0 = String.Compare(x.Ville.DeptCP, m_dep))
        Dim ydep = (0 = String.Compare(y.Ville.DeptCP, m_dep))
        If xdep Xor ydep Then
            Return IIf(xdep, -1, 1)
        End If
        ' Among communes with the same department match, a smaller distance comes first, then
        ' DeptCP order, then the ranking by name prefix and alphabetical order.
        r = x.Dist - y.Dist
        If r <> 0 Then Return r
        r = String.Compare(x.Ville.DeptCP, y.Ville.DeptCP)
        If r <> 0 Then Return r
        Return MyBase.Compare(x.Ville, y.Ville)
    End Function
End Class
Friend Class DblVilleRefCmpLike
    Implements Generic.IComparer(Of DblVille)
    Protected m_nom As String
    Protected m_dep As String

    Public Sub New(ByVal nom As String, ByVal dep As String)
        m_nom = nom
        m_dep = dep
    End Sub
    ''' <summary>
    ''' The rank takes four values: 0 for the same department with a name starting with the query, 1
    ''' for the same department with another name, 2 for another department with a matching start,
    ''' and 3 for neither.
    ''' </summary>
    Private Function GetRank(ByVal v As DblVille) As Integer
        'un rank est une bitmap binaire du style:
        'lhs pour le departement, bit0 pour ville commence par nom (avant tri), bit1...
        Dim r As Integer
        If 0 = String.Compare(v.DeptCP, m_dep) Then
            r = 0
        Else
            r = 2
        End If
        ' The prefix test ignores case under the current culture, so the query "st" matches
        ' "Saint" only through whatever form the normalizer gave both strings.
        If Not v.Nom.StartsWith(m_nom, System.StringComparison.CurrentCultureIgnoreCase) Then
            r += 1
        End If
        Return r
    End Function

    Public Function Compare(ByVal x As DblVille, ByVal y As DblVille) As Integer Implements System.Collections.Generic.IComparer(Of DblVille).Compare
        'on trie par ordre croissant de bitmap
        Dim xrank = GetRank(x)
        Dim yrank = GetRank(y)
        If xrank <> yrank Then
            ' Ranks lie between 0 and 3, so the subtraction cannot overflow and gives the sign
            ' directly.
            Return xrank - yrank
        End If

        'sinon, par ordre alphab
        Return String.Compare(x.Nom, y.Nom, True)
    End Function
End Class
Public Class DblVilleSearchParam
    Private m_nom As String
    Private m_dept As String
    Private m_maxdist As Integer
    Private m_cancelled As Boolean

    Public Sub New(ByVal nom As String, ByVal dept As String, ByVal maxDist As Integer)
        m_nom = nom
        m_dept = dept
        m_maxdist = maxDist
    End Sub
    Public ReadOnly Property Nom() As String
        Get
            Return m_nom
        End Get
    End Property
    Public ReadOnly Property Dept() As String
        Get
            Return m_dept
        End Get
    End Property
    Public ReadOnly Property MaxDist() As Integer
        Get
            Return m_maxdist
        End Get
    End Property
    ''' <summary>
    ''' Setting this during a search makes SelectInternal, SelectLike and SelectApprox return
    ''' Nothing at their next check.
    ''' </summary>
    Public Property Cancelled() As Boolean
        Get
            Return m_cancelled
        End Get
        Set(ByVal value As Boolean)
            m_cancelled = value
        End Set
    End Property

End Class
