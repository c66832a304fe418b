''' <summary> Vue générique affichant des statistiques sur un fichier dans une grille. </summary>
Partial Public Class DblFileStatsCtl
    Inherits ui.DblView


    ''' <summary> Initialise la grille. </summary>
    Protected Overrides Function DblInitialiserInterne() As Boolean
        ' supprime les lignes existantes
        dgv.Rows.Clear()
        ' générère les statistiques spécifiques
        DblInitStats()
        ' Rows are cleared first so that a repeated initialisation does not append a second copy
        ' of every row.
        Return True
    End Function


    ''' <summary> Initialise les statistiques spécifiques. </summary>
    Protected Overridable Sub DblInitStats()
    End Sub


    ''' <summary> Pas d'initialisation de commande. </summary>
    Protected Overrides Sub DblInitCommands()
    End Sub


    ''' <summary> Ajoute une statistique. </summary>
    Protected Sub DblAddStats(ByVal s As DblFileStatsCtl.Stat, ByVal level As Integer)
        ' Without shdiff the last column shows Total, the sum of the two values.
        DblAddStats(s, level, False)
    End Sub


    ''' <summary> Ajoute une statistique. </summary>
    Protected Sub DblAddStats(ByVal s As DblFileStatsCtl.Stat, ByVal level As Integer, ByVal shdiff As Boolean)
        ' prépare la ligne
        Dim r As New DataGridViewRow
        ' Gives the row one cell per grid column, so cells can be addressed by the column Index.
        r.CreateCells(dgv)
        ' affectation du style
        If level = 0 Then
            ' Only top-level rows get the h1 theme style; sub-rows keep the grid's default style.
            Dim t As ui.DblTheme.Style = ui.DblTheme.Current.GetStyle("/FileView/Stats/h1")
            ui.DblDataGridViewStyle.SetCellStyle(r.DefaultCellStyle, t)
        End If
        ' affectation du libellé
        r.Cells(dgcName.Index).Style.Padding = New Padding(16 * level, 0, 0, 0)
        r.Cells(dgcName.Index).Value = s.Text
        ' affectation des deux premières valeurs
        r.Cells(dgcAuto.Index).Value = s.Value1
        r.Cells(dgcUser.Index).Value = s.Value2
        ' With shdiff the last column shows Value2 minus Value1, e.g. 10 and 14 give 4.
        If shdiff Then
            r.Cells(dgcTotal.Index).Value = s.Diff
        Else
            r.Cells(dgcTotal.Index).Value = s.Total
        End If
        ' ajoute
        dgv.Rows.Add(r)
        ' ajoute les sous-lignes
        Dim li As IEnumerable(Of DblFileStatsCtl.Stat) = s.Items
        ' Leaf stats have no Items, which ends the recursion; each nested level is drawn one step
        ' deeper.
        If li IsNot Nothing Then
            For Each so As DblFileStatsCtl.Stat In li
                DblAddStats(so, level + 1, shdiff)
            Next
        End If
    End Sub

#Region "DblFileStatsCtl.Stat"
    ''' <summary> Statistique. </summary>
    Protected Class Stat
        ''' <summary> Texte à afficher. </summary>
        Private m_text As String
        ''' <summary> 1ère valeur. </summary>
        Private m_v1 As Integer
        ''' <summary> 2ème valeur. </summary>
        Private m_v2 As Integer
        ''' <summary> Sous-valeurs. </summary>
        Private m_items As List(Of DblFileStatsCtl.Stat)


        ''' <summary> Instancie. </summary>
        Public Sub New(ByVal _text As String, ByVal _v1 As Integer, ByVal _v2 As Integer)
            m_text = _text
            m_v1 = _v1
            m_v2 = _v2
        End Sub


        ''' <summary> Instancie. </summary>
        Public Sub New(ByVal _text As String, ByVal items As IEnumerable(Of DblFileStatsCtl.Stat))
            m_text = _text
            ' The items are copied into a new list, and the group's values are fixed here as the
            ' sums of its children, e.g. children (3, 1) and (2, 4) give (5, 5).
            m_items = New List(Of Stat)(items)
            For Each s As Stat In m_items
                m_v1 += s.Value1
                m_v2 += s.Value2
            Next
        End Sub


        ''' <summary> Texte à afficher. </summary>
        Public ReadOnly Property Text() As String
            Get
                Return m_text
            End Get
        End Property


        ''' <summary> Première valeur. </summary>
        Public ReadOnly Property Value1() As Integer
            Get
                Return m_v1
            End Get
        End Property


        ''' <summary> Deuxième valeur. </summary>
        Public ReadOnly Property Value2() As Integer
            Get
                Return m_v2
            End Get
        End Property


        ''' <summary> Valeur totale. </summary>
        Public ReadOnly Property Total() As Integer
            Get
                ' Used when the two values are separate parts of one whole, such as automatic and
                ' manual.
                Return m_v1 + m_v2
            End Get
        End Property


        ''' <summary> Valeur différence. </summary>
        Public ReadOnly Property Diff() As Integer
            Get
                ' Negative when the second value is lower than the first.
                Return m_v2 - m_v1
            End Get
        End Property

        ''' <summary>
        ''' Nothing for stats built with the three-value constructor.
        ''' </summary>
        Public ReadOnly Property Items() As IEnumerable(Of DblFileStatsCtl.Stat)
            Get
                Return m_items
            End Get
        End Property

    End Class
#End Region


End Class
