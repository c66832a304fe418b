' Builds and hosts data-bound grids for DblDatafile records. DblDataFileGridStruct first adds an
' ID column, then standard field columns looked up by field id. It searches the main file first,
' then extra files whose dictionary key is appended to the column name, and tags every field
' column with its DblField so it can be found again. DblDataGridView wraps the grid:
' DblInitialiserStruct builds the columns and stores the file used for filtering, filter text
' changes become a binding-source filter followed by a record-count refresh, and per-column casing
' is applied when a text cell enters edit mode. Shared settings methods persist column width,
' visibility and display order under a key prefix.
Option Explicit On
Option Strict On

Imports prisarex.Dbl
Imports System.Collections.Generic
Imports System.ComponentModel
Imports trig.windows
Imports trig
Imports trig.collections
Imports trig.sql

Public Class DblDataFileGridStruct

    ''' <summary>
    ''' Grid that receives every column this instance creates.
    ''' </summary>
    Private m_dgv As DataGridView
    Private m_file As DblDatafile
    ''' <summary>
    ''' Filled by the constructor with the caller's entries, so later changes to the caller's
    ''' dictionary do not affect lookups.
    ''' </summary>
    Private m_exfiles As New Dictionary(Of String, DblDatafile)
    ''' <summary>
    ''' Set only by InitialiserGridStandard; grids built with InitialierGridDdbl leave it Nothing,
    ''' so IdColumn returns Nothing for them.
    ''' </summary>
    Private m_idCol As DataGridViewTextBoxColumn

    ' === Méthodes génériques pour instanciation datagrids
    Public Shared Function InitialiserGridStandard(ByVal dgv As DataGridView, _
                                               ByVal file As DblDatafile, _
                                               ByVal exfiles As Collections.Generic.Dictionary(Of String, DblDatafile), _
                                               ByVal [readonly] As Boolean, _
                                               ByVal sort As Boolean) As DblDataFileGridStruct

        Dim s As New DblDataFileGridStruct(dgv, file, exfiles)
        s.m_idCol = s.CreateIdColumn()

        ' Call order is column order; a field id found neither in the file nor in any extra file
        ' adds no column, and the next one follows directly.
        s.AddColumn(DblFieldId.Reference, 70)
        s.AddColumn(DblFieldId.CodeArticle, 160)
        s.AddColumn(DblFieldId.CodeCategorie, 120)
        s.AddColumn(DblFieldId.CodeGroupe, 120)
        s.AddColumn(DblFieldId.NomCommercial, 230)
        s.AddColumn(DblFieldId.CodeExterne, 130)
        s.AddColumn(DblFieldId.NoSerie, 130)
        s.AddColumn(DblFieldId.Date, 70)
        s.AddColumn(DblFieldId.Emplacement, 180)
        s.AddColumn(DblFieldId.Cout, 70)
        s.AddColumn(DblFieldId.CodeFournisseur, 130)
        s.AddColumn(DblFieldId.Quantite, 50)
        s.AddColumn(DblFieldId.Prix, 50)

        Dim c As DataGridViewColumn

        ' The file's other fields go after the standard columns, 100 pixels wide; those with no
        ' known id are read-only.
        For Each ch As DblField In file.Champs
            ' Fields without a known id always get a column, even when a column already carries
            ' them.
            If ch.FieldId = DblFieldId.None Then
                c = s.AddColumn(ch, String.Empty, 100)
                c.ReadOnly = True
            ElseIf s.GetFieldColumn(ch) Is Nothing Then
                s.AddColumn(ch, String.Empty, 100)
            End If
        Next

        ' A false flag leaves each column's own state, so the ID column and the unknown-id columns
        ' stay read-only.
        If [readonly] Then
            For Each c In dgv.Columns
                c.ReadOnly = [readonly]
            Next
        End If
        If sort = False Then
            For Each c In dgv.Columns
                c.SortMode = DataGridViewColumnSortMode.NotSortable
            Next
        End If
        Return s

    End Function
    Public Shared Function InitialiserGridStandard(ByVal dgv As DataGridView, _
                                           ByVal file As DblDatafile, _
                                           ByVal [readonly] As Boolean, _
                                           ByVal sort As Boolean) As DblDataFileGridStruct
        ' Same layout with no extra files, so standard fields come from the main file only.
        Return InitialiserGridStandard(dgv, file, Nothing, [readonly], sort)
    End Function
    ''' <summary>
    ''' Narrower, fully read-only layout: no group, cost, quantity or price columns, and only
    ''' unknown-id fields are appended, with no value type set and headers taken from Name rather
    ''' than Text.
    ''' </summary>
    Public Shared Function InitialierGridDdbl(ByVal dgv As DataGridView, _
                                           ByVal file As DblDatafile) As DblDataFileGridStruct
        Dim c As DataGridViewTextBoxColumn
        Dim newitem As New DblDataFileGridStruct(dgv, file, Nothing)
        ' The returned column is not kept, so IdColumn stays Nothing on this instance.
        newitem.CreateIdColumn()
        newitem.AddColumn(DblFieldId.Reference, 60)
        newitem.AddColumn(DblFieldId.CodeArticle, 120)
        newitem.AddColumn(DblFieldId.CodeCategorie, 80)
        newitem.AddColumn(DblFieldId.NomCommercial, 150)
        newitem.AddColumn(DblFieldId.CodeExterne, 100)
        newitem.AddColumn(DblFieldId.NoSerie, 80)
        newitem.AddColumn(DblFieldId.Date, 60)
        newitem.AddColumn(DblFieldId.Emplacement, 120)
        newitem.AddColumn(DblFieldId.CodeFournisseur, 50)
        For Each ch As DblField In file.Champs
            If ch.FieldId = DblFieldId.None Then
                c = New DataGridViewTextBoxColumn
                c.DataPropertyName = ch.ColumnName
                c.HeaderText = ch.Name
                c.Width = 100
                c.Tag = ch
                dgv.Columns.Add(c)
            End If
        Next
        For Each c In dgv.Columns
            c.ReadOnly = True
        Next
        Return newitem
    End Function
    Private Sub New(ByVal dgv As DataGridView, ByVal file As DblDatafile, ByVal exfiles As Collections.Generic.Dictionary(Of String, DblDatafile))
        m_dgv = dgv
        m_file = file
        If exfiles IsNot Nothing Then
            For Each k As String In exfiles.Keys
                m_exfiles.Add(k, exfiles.Item(k))
            Next
        End If
    End Sub
    Public ReadOnly Property IdColumn() As System.Windows.Forms.DataGridViewTextBoxColumn
        Get
            Return m_idCol
        End Get
    End Property
    ''' <summary>
    ''' Binds to an "id" property of the data source, right-aligned and never editable regardless of
    ''' the readonly flag.
    ''' </summary>
    Private Function CreateIdColumn() As System.Windows.Forms.DataGridViewTextBoxColumn
        Dim c As New DataGridViewTextBoxColumn
        c.Name = "id"
        c.DataPropertyName = c.Name
        c.HeaderText = "ID"
        c.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        c.Width = 90
        c.ReadOnly = True
        m_dgv.Columns.Add(c)
        Return c
    End Function

    ''' <summary>
    ''' The main file wins; otherwise extra files are tried in dictionary order and the first with
    ''' the field is used. Example: a field missing from the main file but present in the file keyed
    ''' "_f" gives a column named and bound as its ColumnName followed by "_f".
    ''' </summary>
    Private Function AddColumn(ByVal id As DblFieldId, ByVal width As Integer) As DataGridViewColumn

        Dim f As DblField = m_file.ChampId(id)
        Dim col As DataGridViewColumn = Nothing
        If f IsNot Nothing Then Return AddColumn(f, String.Empty, width)

        For Each nsfx As String In m_exfiles.Keys
            Dim exfile As DblDatafile = m_exfiles.Item(nsfx)
            f = exfile.ChampId(id)
            If f IsNot Nothing Then
                col = AddColumn(f, nsfx, width)
                Exit For
            End If
        Next
        Return col

    End Function

    ''' <summary>
    ''' An empty or null suffix binds to the plain ColumnName; any suffix changes both Name and
    ''' DataPropertyName, so the data source must expose the suffixed name.
    ''' </summary>
    Private Function AddColumn(ByVal f As DblField, _
                               ByVal nsfx As String, _
                               ByVal width As Integer) As DataGridViewColumn
        Dim newitem As New DataGridViewTextBoxColumn
        If String.IsNullOrEmpty(nsfx) Then
            newitem.Name = f.ColumnName
            newitem.DataPropertyName = f.ColumnName
        Else
            newitem.Name = f.ColumnName & nsfx
            newitem.DataPropertyName = newitem.Name
        End If
        newitem.HeaderText = f.Text
        newitem.Width = width
        newitem.Tag = f
        m_dgv.Columns.Add(newitem)
        ' Dates, decimals (as Double) and integers get typed cells, with numbers right-aligned;
        ' everything else is a string column.
        Select Case f.Type
            Case prisarex.DblFieldDatatype.Date
                newitem.ValueType = GetType(Date)
            Case prisarex.DblFieldDatatype.Decimal
                newitem.ValueType = GetType(Double)
                newitem.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Case prisarex.DblFieldDatatype.Integer
                newitem.ValueType = GetType(Integer)
                newitem.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            Case Else
                newitem.ValueType = GetType(String)
                ' A length of zero or less leaves the input length unlimited.
                If f.Length > 0 Then newitem.MaxInputLength = f.Length
        End Select
        ' Every new column starts editable; callers decide read-only state afterwards.
        newitem.ReadOnly = False
        Return newitem
    End Function

    ''' <summary>
    ''' Linear scan comparing each column's Tag by reference with the given field; Nothing for a
    ''' null field or no match.
    ''' </summary>
    Public Function GetFieldColumn(ByVal fld As DblField) As DataGridViewColumn
        If fld Is Nothing Then Return Nothing
        Dim c As DataGridViewColumn
        For Each c In m_dgv.Columns
            If c.Tag Is fld Then Return c
        Next
        Return Nothing
    End Function
End Class

Public Class DblDataGridView

    Protected m_file As DblDatafile
    Protected m_fltFields As String()
    ''' <summary>
    ''' True only while DblAppliquerFiltre assigns the filter, so overriding code can tell
    ''' filter-driven changes apart.
    ''' </summary>
    Protected m_binding As Boolean
    ''' <summary>
    ''' Keyed by column Index, not by column object; setting the same index again replaces the
    ''' earlier casing.
    ''' </summary>
    Private m_colcasing As New Dictionary(Of Integer, CharacterCasing)
    Private m_fixedcols As DataGridViewColumn()

    ''' <summary>
    ''' Keys take the form "&lt;key&gt;.columns.&lt;name&gt;.width", ".visible" and ".index";
    ''' unnamed columns are skipped. Visibility goes through CInt, so True is stored as -1, which
    ''' the restore's nonzero test reads back as visible.
    ''' </summary>
    Public Shared Sub DblSaveSettings(ByVal g As DataGridView, ByVal s As DblSettings, ByVal key As String)
        Dim c As DataGridViewColumn
        Dim ofs As Integer
        Dim k As String
        For Each c In g.Columns
            k = c.Name
            If Not String.IsNullOrEmpty(k) Then
                k = String.Format("{0}.columns.{1}.", key, k)
                s.Set(k & "width", c.Width)
                s.Set(k & "visible", CInt(c.Visible))
                ' Frozen columns keep their position, so no index is stored for them.
                If Not c.Frozen Then
                    s.Set(k & "index", c.DisplayIndex)
                End If
            End If
        Next
        ofs = g.HorizontalScrollingOffset
        If ofs > 0 Then
            s.Set(key & ".horizontalScrollingOffset", ofs)
        End If
    End Sub

    ''' <summary>
    ''' Each column is restored inside its own Try, so a bad setting is logged and the remaining
    ''' columns still load; missing keys fall back to the column's current values.
    ''' </summary>
    Public Shared Sub DblRestoreSettings(ByVal g As DataGridView, ByVal s As DblSettings, ByVal key As String)
        Dim c As DataGridViewColumn
        Dim allowOrder As Boolean = g.AllowUserToOrderColumns
        Dim idx As Integer
        Dim k As String
        For Each c In g.Columns
            k = c.Name
            If Not String.IsNullOrEmpty(k) Then
                k = String.Format("{0}.columns.{1}.", key, k)
                Try
                    c.Width = s.GetInteger(k & "width", c.Width)
                    c.Visible = s.GetInteger(k & "visible", CInt(c.Visible)) <> 0
                    ' Order is restored only when users may reorder columns. The index is clamped
                    ' to the last position: with 10 columns a saved 12 becomes 9.
                    If allowOrder AndAlso Not c.Frozen Then
                        idx = s.GetInteger(k & "index", c.DisplayIndex)
                        If idx >= g.ColumnCount Then
                            idx = g.ColumnCount - 1
                        End If
                        c.DisplayIndex = idx
                    End If
                Catch ex As Exception
                    TLog.LogWrite(ex)
                End Try
            End If
        Next
    End Sub

    Public Sub New()
        InitializeComponent()
        ' Links tb to the grid right after the designer controls exist.
        tb.DblDataGridView = dgv
    End Sub

    ''' <summary>
    ''' Always builds a sortable grid without extra files; editable article-code and location
    ''' columns are forced to upper case. With readOnly set, every column is read-only, so no casing
    ''' is registered.
    ''' </summary>
    Public Sub DblInitialiserStruct(ByVal file As DblDatafile, ByVal [readOnly] As Boolean)
        m_file = file
        DblDataFileGridStruct.InitialiserGridStandard(dgv, m_file, [readOnly], True)
        Dim c As DataGridViewColumn
        For Each c In dgv.Columns
            If Not c.ReadOnly AndAlso TypeOf c.Tag Is DblField Then
                Dim id As DblFieldId = DirectCast(c.Tag, DblField).FieldId
                If id = DblFieldId.CodeArticle OrElse id = DblFieldId.Emplacement Then
                    DblSetTextboxColumnCasing(c, CharacterCasing.Upper)
                End If
            End If
        Next
    End Sub

    Public Sub DblSetDataSource(ByVal file As DblDatafile, ByVal data As Object, ByVal autoSetWidth As Boolean)
        ' The record count is refreshed straight away so the status text matches the new data.
        bindsrc.DataSource = data
        DblUpdateRecordCount()
        If autoSetWidth Then
            dgv.TAutoSetWidth()
        End If
    End Sub

    Public Sub DblSetDataSource(ByVal file As DblDatafile, ByVal data As Object)
        DblSetDataSource(file, data, False)
    End Sub

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public Property DblFilterText() As String
        Get
            Return tb.DblFilterText
        End Get
        Set(ByVal value As String)
            tb.DblFilterText = value
        End Set
    End Property

    ''' <summary>
    ''' When set, filtering ignores the file's own expression and searches these names instead.
    ''' </summary>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public Property DblFilterFields() As String()
        Get
            Return m_fltFields
        End Get
        Set(ByVal value As String())
            m_fltFields = value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public Property DblFixedColumns() As DataGridViewColumn()
        Get
            Return m_fixedcols
        End Get
        Set(ByVal value As DataGridViewColumn())
            m_fixedcols = value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Protected ReadOnly Property DblToolbar() As ToolStrip
        Get
            Return tb.ts
        End Get
    End Property

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property DblHandleClipboardContextMenu() As Boolean
        Get
            Return dgv.THandleClipboardContextMenu
        End Get
        Set(ByVal value As Boolean)
            dgv.THandleClipboardContextMenu = value
        End Set
    End Property

    <Category("Prisarex")> _
    <DefaultValue(False)> _
    Public Property DblAllowPaste() As Boolean
        Get
            Return dgv.TAllowPaste
        End Get
        Set(ByVal value As Boolean)
            dgv.TAllowPaste = value
        End Set
    End Property

    ''' <summary>
    ''' The default cursor is restored in Finally, even if applying the filter throws.
    ''' </summary>
    Private Sub DblFilter()
        Try
            TCurrentCursor.SetWait()
            DblAppliquerFiltre(tb.DblFilterText)
        Finally
            TCurrentCursor.SetDefault()
        End Try
    End Sub

    ''' <summary>
    ''' The flag is cleared in Finally so a failing filter cannot leave it set.
    ''' </summary>
    Protected Overridable Sub DblAppliquerFiltre(ByVal f As String)
        Try
            m_binding = True
            bindsrc.Filter = DblPrepareFilterExpression(f)
            DblUpdateRecordCount()
        Finally
            m_binding = False
        End Try
    End Sub

    ''' <summary>
    ''' Without filter fields, the file's expression is used, or Nothing when no file is set.
    ''' Otherwise each name becomes a like test joined with " or ": fields {"A", "B"} give "(A like
    ''' v) or (B like v)", with v from PrepareViewFilterInClause.
    ''' </summary>
    Private Function DblPrepareFilterExpression(ByVal f As String) As String
        If m_fltFields Is Nothing Then
            If m_file Is Nothing Then Return Nothing
            Return m_file.PrepareFilterExpression(f, SqlFormatter.SqlServer, Nothing)
        End If
        Dim v As String
        Dim fmt As SqlFormatter = SqlFormatter.SqlServer
        Dim w As New SqlWhereStringBuilder(fmt, " or ")
        v = TDataHelper.PrepareViewFilterInClause(f, True)
        For Each fld As String In m_fltFields
            w.Append("(" & fld & " like " & v & ")")
        Next
        Return w.ToString()
    End Function

    Protected Sub DblUpdateRecordCount(ByVal rc As Integer)
        tb.DblSetRecordCountStatusText(rc)
    End Sub

    Protected Sub DblUpdateRecordCount(ByVal t As String)
        tb.DblSetRecordCountStatusText(t)
    End Sub

    ''' <summary>
    ''' Reports 0 when nothing is bound, instead of reading Count.
    ''' </summary>
    Protected Overridable Sub DblUpdateRecordCount()
        Dim rc As Integer
        If bindsrc.DataSource Is Nothing Then
            rc = 0
        Else
            rc = bindsrc.Count
        End If
        tb.DblSetRecordCountStatusText(rc)
    End Sub

    Public Sub DblSetTextboxColumnCasing(ByVal col As DataGridViewColumn, ByVal cc As CharacterCasing)
        m_colcasing(col.Index) = cc
    End Sub

    ''' <summary>
    ''' The editing TextBox can be reused across columns, so a column with no registered casing is
    ''' reset to Normal rather than keeping the previous one.
    ''' </summary>
    Protected Overridable Sub DblSetCellTextboxCasing(ByVal col As DataGridViewColumn, ByVal tb As TextBox)
        If tb Is Nothing Then Return
        Dim cc As CharacterCasing
        If col Is Nothing OrElse Not m_colcasing.TryGetValue(col.Index, cc) Then
            tb.CharacterCasing = CharacterCasing.Normal
        Else
            tb.CharacterCasing = cc
        End If
    End Sub

    Public Sub DblSaveSettings(ByVal s As DblSettings, ByVal key As String)
        DblSaveSettings(dgv, s, key)
    End Sub

    Public Sub DblRestoreSettings(ByVal s As DblSettings, ByVal key As String)
        DblRestoreSettings(dgv, s, key)
    End Sub

    ''' <summary>
    ''' Only text editors get casing; other editing controls are left untouched.
    ''' </summary>
    Private Sub dgv_EditingControlShowing(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs) Handles dgv.EditingControlShowing
        If Not TypeOf e.Control Is TextBox Then Return
        DblSetCellTextboxCasing(dgv.Columns(dgv.CurrentCell.ColumnIndex), DirectCast(e.Control, TextBox))
    End Sub

    ''' <summary>
    ''' Every filter text change re-applies the filter immediately.
    ''' </summary>
    Private Sub tb_DblSetFilterTextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb.DblFilterTextChanged
        DblFilter()
    End Sub
End Class
