' Translates theme styles into DataGridView settings. The shared SetCellStyle copies a theme
' style's colours and font onto a cell style, skipping empty or missing values so the grid's
' defaults remain, and the column helpers route cell and header styles through it. An instance
' resolves the grid's named sub-styles once, from the theme's "/DataGridView" node. SetStyle then
' pushes row, alternating-row, default and border settings onto a grid, and the Error, Change and
' Light styles are held for callers to apply.
Imports trig
Imports trig.windows
Imports System.Drawing

Public Class DblDataGridViewStyle

    Public Shared Sub SetColumnStyle(ByVal col As DataGridViewColumn, ByVal cellStyle As DblTheme.Style, ByVal headerStyle As DblTheme.Style)
        SetCellStyle(col.DefaultCellStyle, cellStyle)
        SetCellStyle(col.HeaderCell.Style, headerStyle)
    End Sub

    ''' <summary>
    ''' Single-style overload: the same style is used for both the cells and the header.
    ''' </summary>
    Public Shared Sub SetColumnStyle(ByVal col As DataGridViewColumn, ByVal style As DblTheme.Style)
        SetColumnStyle(col, style, style)
    End Sub

    Public Shared Sub SetCellStyle(ByVal cs As DataGridViewCellStyle, ByVal s As DblTheme.Style)
        If s Is Nothing Then Exit Sub
        If Not s.BackColor.IsEmpty Then cs.BackColor = s.BackColor.Color
        If Not s.ForeColor.IsEmpty Then cs.ForeColor = s.ForeColor.Color
        If s.Font IsNot Nothing Then cs.Font = s.Font
        ' Selection colours come from the ":Selected" sub-style. When GetStyle hands back the
        ' theme's Default style, it counts as absent and the cell style's selection colours are
        ' left alone.
        s = s.GetStyle(":Selected")
        If s IsNot s.Theme.Default Then
            If Not s.BackColor.IsEmpty Then cs.SelectionBackColor = s.BackColor.Color
            If Not s.ForeColor.IsEmpty Then cs.SelectionForeColor = s.ForeColor.Color
        End If
    End Sub

#Region " Themes "

    Private m_gs As DblTheme.Style
    Private m_row As DblTheme.Style
    Private m_rowAlt As DblTheme.Style
    Private m_error As DblTheme.Style
    Private m_change As DblTheme.Style
    Private m_light As DblTheme.Style

    Public Sub New(ByVal th As DblTheme)
        m_gs = th.GetStyle("/DataGridView")
        With m_gs
            m_row = .GetStyle("Row")
            m_rowAlt = .GetStyle("AltRow")
            m_error = .GetStyle("Error")
            m_change = .GetStyle("Change")
            m_light = .GetStyle("Light")
        End With
    End Sub

    Public Sub SetStyle(ByVal dgv As DataGridView)
        SetCellStyle(dgv.RowsDefaultCellStyle, m_row)
        SetCellStyle(dgv.AlternatingRowsDefaultCellStyle, m_rowAlt)
        SetCellStyle(dgv.DefaultCellStyle, m_gs)

        If Not m_gs.BackColor.IsEmpty Then dgv.BackgroundColor = m_gs.BackColor.Color

        ' Which border sides are set decides the style: left or right gives vertical lines, top or
        ' bottom gives horizontal lines, and both give Single. The colour is the first non-empty
        ' one of left, right, top and bottom. For example, only Top set with a colour yields
        ' SingleHorizontal in that colour.
        Dim bdr As DblTheme.Borders = m_gs.Borders
        Dim bds As DataGridViewCellBorderStyle = DataGridViewCellBorderStyle.None
        Dim bc As Drawing.Color = Color.Empty
        If Not bdr.Left.IsEmpty OrElse Not bdr.Right.IsEmpty Then
            bds = DataGridViewCellBorderStyle.SingleVertical
            bc = bdr.Left.Color
            If bc.IsEmpty Then bc = bdr.Right.Color
        End If
        If Not bdr.Top.IsEmpty OrElse Not bdr.Bottom.IsEmpty Then
            If bds = DataGridViewCellBorderStyle.SingleVertical Then
                bds = DataGridViewCellBorderStyle.Single
            Else
                bds = DataGridViewCellBorderStyle.SingleHorizontal
            End If
            If bc.IsEmpty Then bc = bdr.Top.Color
            If bc.IsEmpty Then bc = bdr.Bottom.Color
        End If
        bdr = Nothing
        ' Sides that are set but carry no colour anywhere still end with no cell borders.
        If bc.IsEmpty OrElse bds = DataGridViewCellBorderStyle.None Then
            dgv.CellBorderStyle = DataGridViewCellBorderStyle.None
        Else
            dgv.CellBorderStyle = bds
            dgv.GridColor = bc
        End If
    End Sub

    Public ReadOnly Property [Error]() As DblTheme.Style
        Get
            Return m_error
        End Get
    End Property

    Public ReadOnly Property [Change]() As DblTheme.Style
        Get
            Return m_change
        End Get
    End Property

    Public ReadOnly Property Light() As DblTheme.Style
        Get
            Return m_light
        End Get
    End Property

#End Region

End Class
