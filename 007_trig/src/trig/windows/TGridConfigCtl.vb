' Hosts a grid that lists the columns of another grid, one row per column, where the user can
' toggle visibility, edit widths and reorder rows from a toolbar. The nested row source snapshots
' the configured grid's columns into a private list when ConfiguredGrid is set, and edits change
' only that list. ApplyChanges must then be called to rebuild the configured grid's column
' collection in the list's order, after which the snapshot is taken again.
Imports System.Configuration

Namespace trig.windows
Public Class TGridConfigCtl
    Inherits System.Windows.Forms.UserControl

#Region " Code généré par le Concepteur Windows Form "

    Public Sub New()
        MyBase.New()

        'Cet appel est requis par le Concepteur Windows Form.
        InitializeComponent()

        'Ajoutez une initialisation quelconque après l'appel InitializeComponent()
        InitControl()
    End Sub

#End Region


#Region "Privates"
    Friend cg As TGrid
    Private m_DS As CfgDataSource
    Private m_CfgGrid As TGrid
#End Region


#Region "Open Internals"
    ''' <summary>
    ''' The up and down buttons shift the selected rows by one position; rows outside the allowed
    ''' range are handled by the row source's MoveRow.
    ''' </summary>
    Private Sub tbEdit_ButtonClick(ByVal sender As Object, ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs) Handles tbEdit.ButtonClick
        If e.Button Is tbbMoveRowUp Then
            cg.Rows.MoveSelectedRows(-1)
        ElseIf e.Button Is tbbMoveRowDown Then
            cg.Rows.MoveSelectedRows(1)
        End If
    End Sub
#End Region

#Region "Privates"

    ''' <summary>
    ''' Builds the editing grid before any grid is configured, so the row source exists by the time
    ''' the ConfiguredGrid setter uses m_DS.
    ''' </summary>
    Private Sub InitControl()
        cg = New TGrid
        Me.Controls.Add(cg)
        cg.RowSelection = TGridRowSelectionMode.Multiple
        cg.ShowRowHeaders = True
        cg.FullRowSelect = False

        m_DS = New CfgDataSource(cg)

        cg.Dock = DockStyle.Fill
        pToolbar.Dock = DockStyle.Top
        ' Sending the toolbar to the back makes it dock first at the top, so the Fill-docked grid
        ' takes only the space left below it.
        pToolbar.SendToBack()

        tbbMoveRowUp.ImageIndex = tgWindowsForms.resLoadImageListIcon("grid_row_up.ico", il)
        tbbMoveRowDown.ImageIndex = tgWindowsForms.resLoadImageListIcon("grid_row_down.ico", il)
    End Sub

    Public Property ConfiguredGrid() As TGrid
        Get
            Return m_CfgGrid
        End Get
        Set(ByVal Value As TGrid)
            m_CfgGrid = Value
            m_DS.ConfiguredGrid = Value
            ' The toolbar is hidden when any column of the configured grid sits under a
            ' multi-column group header, because reordering is then disabled.
            tbEdit.Visible = m_DS.CanReorder
        End Set
    End Property

    Public Sub ApplyChanges()
        m_DS.ApplyChanges()
    End Sub

#End Region

#Region "DataSource"

    ''' <summary>
    ''' Row source for the editing grid; each row is a ColumnData entry, and m_Data order is the
    ''' column order that ApplyChanges will write back.
    ''' </summary>
    Private Class CfgDataSource
        Inherits TGridRowSource


        Private Class ColumnData
            ''' <summary>
            ''' Position of the column in the configured grid when the snapshot was taken;
            ''' ApplyChanges uses it to find the column object again.
            ''' </summary>
            Public CurrentIndex As Integer
            Public Text As String
            Public Visible As Boolean
            Public Width As Integer
            Public CanReorder As Boolean
            Public Column As TGridColumn
        End Class

        ''' <summary>
        ''' Optional application setting that appends each column's mapping name or index to the
        ''' displayed name.
        ''' </summary>
        Private m_ShowMappings As Boolean = NBool(ConfigurationManager.AppSettings("trig.windows.TGridConfigCtl.ShowMappings"))
        Private m_Col_Name, m_Col_Width, m_Col_Visible As TGridColumn
        Private m_CfgGrid As TGrid
        Private m_Data As ArrayList
        Private m_CanReorder As Boolean

        ''' <summary>
        ''' Replaces the host grid's columns with name (read-only), visible checkbox and width, then
        ''' registers this object as that grid's row source.
        ''' </summary>
        Public Sub New(ByVal parentGrid As TGrid)
            With parentGrid
                .Columns.Clear()
                m_Col_Name = .Columns.AddNewColumn("Colonne", , , , 200)
                m_Col_Name.ReadOnly = True
                m_Col_Visible = .Columns.AddNewColumn("Afficher", , , TGridColumn.ColumnType.Checkbox, 52)
                m_Col_Width = .Columns.AddNewColumn("Largeur", , , , 100)
                m_Col_Width.TextAlign = ContentAlignment.MiddleRight
            End With
            parentGrid.SetRowSource(Me)
        End Sub

        Private Sub InitDataSource()
            Dim col As TGridColumn
            Dim cd As ColumnData
            Dim gh As TGridGroupHeader
            Dim cc As Integer
            Dim hdrs As Boolean

            m_CanReorder = False
            If m_CfgGrid Is Nothing Then
                m_Data = Nothing
                m_Grid.RowCountChanged()
                Exit Sub
            End If

            m_Data = New ArrayList
            hdrs = False
            cc = 0
            ' cc counts how many of the following columns are still covered by a group header
            ' started earlier. For example, a header with Colspan 3 on column 0 sets cc to 2, so
            ' columns 1 and 2 get CanReorder False and column 3 starts at cc 0 again.
            For Each col In m_CfgGrid.Columns
                cd = New ColumnData
                cd.CurrentIndex = col.Index
                cd.Column = col
                cd.Text = col.GetFullText(" / ")
                cd.Visible = col.Visible
                cd.Width = col.Width
                cd.CanReorder = (cc = 0)
                m_Data.Add(cd)

                If Not col.GroupHeaders Is Nothing Then
                    For Each gh In col.GroupHeaders
                        If gh.Colspan > cc Then cc = gh.Colspan
                    Next
                End If
                If cc > 1 Then
                    hdrs = True
                    cc -= 1
                Else
                    cc = 0
                End If
            Next
            ' A single span wider than one column disables reordering for the whole grid.
            m_CanReorder = Not hdrs
        End Sub

        Public Property ConfiguredGrid() As TGrid
            Get
                Return m_CfgGrid
            End Get
            Set(ByVal Value As TGrid)
                m_CfgGrid = Value
                InitDataSource()
                m_Grid.RowCountChanged()
            End Set
        End Property

        Friend ReadOnly Property CanReorder() As Boolean
            Get
                Return m_CanReorder
            End Get
        End Property

        Public Overrides ReadOnly Property RowCount() As Integer
            Get
                If m_Data Is Nothing Then
                    Return 0
                Else
                    Return m_Data.Count
                End If
            End Get
        End Property

        Public Overrides Function GetCellValue(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Object
            Dim cd As ColumnData
            If m_Data Is Nothing Then Exit Function
            cd = m_Data(rowIndex)
            With cd
                If col Is m_Col_Name Then
                    ' Len is used as a condition, so the mapping name is shown when it is not
                    ' empty; otherwise a non-zero MappingIndex is shown.
                    If m_ShowMappings AndAlso Len(.Column.MappingName) Then
                        Return .Text & " (" & .Column.MappingName & ")"
                    ElseIf m_ShowMappings AndAlso .Column.MappingIndex Then
                        Return .Text & " (" & .Column.MappingIndex & ")"
                    Else
                        Return .Text
                    End If
                ElseIf col Is m_Col_Visible Then
                    Return .Visible
                ElseIf col Is m_Col_Width Then
                    Return .Width
                End If
            End With
        End Function

        ''' <summary>
        ''' The name column is read-only, so only visibility and width are stored; any other column
        ''' returns False.
        ''' </summary>
        Public Overrides Function SetCellValue(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal value As Object) As Boolean
            Dim cd As ColumnData
            Dim w As Integer
            If m_Data Is Nothing Then Exit Function
            cd = m_Data(rowIndex)
            With cd
                If col Is m_Col_Visible Then
                    .Visible = NBool(value)
                    Return True
                ElseIf col Is m_Col_Width Then
                    w = NInteger(value)
                    ' Widths below 8 are raised to 8, so a column cannot be shrunk to nothing.
                    If w < 8 Then w = 8
                    .Width = w
                    Return True
                End If
            End With
        End Function

        ''' <summary>
        ''' The row is removed before the target is computed, so the target indexes the shortened
        ''' list. With 5 rows, moving row 3 by +1 gives a target of 4, which equals the new count of
        ''' 4, so the entry is appended at the end.
        ''' </summary>
        Public Overrides Function MoveRow(ByVal row As Integer, ByVal delta As Integer) As Boolean
            Dim cd As ColumnData
            If delta = 0 Then Return True
            If row < 0 Or row >= m_Data.Count Then Exit Function
            cd = m_Data(row)
            ' Columns covered by an earlier group header keep their place.
            If Not cd.CanReorder Then Exit Function
            m_Data.RemoveAt(row)
            row += delta
            If row < 0 Then row = 0
            If row < m_Data.Count Then
                m_Data.Insert(row, cd)
            Else
                m_Data.Add(cd)
            End If
            Return True
        End Function

        Public Sub ApplyChanges()
            If m_CfgGrid Is Nothing Or m_Data Is Nothing Then Exit Sub
            Dim col As TGridColumn
            Dim cd As ColumnData
            ' One entry per column, indexed by the original column index, so each ColumnData can
            ' find its column after the collection is cleared.
            Dim aDefaults(m_Data.Count - 1) As TGridColumn
            Me.m_CfgGrid.Columns.CopyTo(aDefaults, 0)
            m_CfgGrid.Columns.Clear()
            For Each cd In m_Data
                col = aDefaults(cd.CurrentIndex)
                col.Width = cd.Width
                col.Visible = cd.Visible
                m_CfgGrid.Columns.Add(col)
            Next
            ' Taking the snapshot again resets CurrentIndex to the new positions, so a later
            ' ApplyChanges indexes aDefaults correctly.
            InitDataSource()
        End Sub

    End Class

#End Region

End Class
End Namespace
