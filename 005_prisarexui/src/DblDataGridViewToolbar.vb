' A toolbar for a DataGridView with a filter box, a record-count status label and a column-chooser
' drop-down. The filter raises DblFilterTextChanged on Return or on the search button, but only
' when the text differs from the last text it reported. Assigning DblDataGridView disposes the
' chooser's entries, so the next opening of the drop-down rebuilds the chooser from the current
' grid and DblFixedColumns. Set both before the drop-down is opened.
Imports trig
Imports trig.windows

Public Class DblDataGridViewToolbar

    ''' <summary>
    ''' The format holds up to four "|"-separated variants picked by count: index 0 for more than
    ''' one, 1 for exactly one, 2 for zero and 3 for negative. A missing variant gives an empty
    ''' string. With "a {0}|one|none", 5 yields "a 5", 1 yields "one", 0 yields "none" and -1 yields
    ''' "". An empty format falls back to trig_lib.NStr.
    ''' </summary>
    Public Shared Function DblFormatRecordCount(ByVal c As Integer, ByVal fmt As String) As String
        If String.IsNullOrEmpty(fmt) Then
            Return trig.trig_lib.NStr(c)
        End If
        Dim sfmt As String() = fmt.Split("|"c)
        Dim zs As String = String.Empty
        If c < 0 Then
            If sfmt.Length > 3 Then
                zs = sfmt(3)
            End If
        ElseIf c = 0 Then
            If sfmt.Length > 2 Then
                zs = sfmt(2)
            End If
        ElseIf c = 1 Then
            If sfmt.Length > 1 Then
                zs = sfmt(1)
            End If
        Else
            If sfmt.Length > 0 Then
                zs = sfmt(0)
            End If
        End If
        Return String.Format(zs, c)
    End Function

    Public Shared Function DblFormatRecordCount(ByVal c As Integer) As String
        Return DblFormatRecordCount(c, My.Resources.RecordCount)
    End Function

    Public Event DblFilterTextChanged(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        Me.InitializeComponent()
        InitControl()
    End Sub

    Private Sub InitControl()
        ts.Renderer = New DblToolStripRenderer
        tsFilterBt.Image = DblTheme.Current.Icons.SearchBmp16
        tsSelectColumns.Image = DblTheme.Current.Icons.TableBmp16
    End Sub

    Private m_dgv As DataGridView
    Private m_fixedcols As DataGridViewColumn()
    Private m_lflt As String

    <System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <System.ComponentModel.Browsable(False)> _
    Public Property DblDataGridView() As DataGridView
        Get
            Return m_dgv
        End Get
        Set(ByVal value As DataGridView)
            m_dgv = value
            ' Items are disposed before the list is cleared so that the old chooser host is
            ' released. The empty list is what makes DropDownOpening build a new chooser for the
            ' new grid.
            For i As Integer = tsSelectColumns.DropDown.Items.Count - 1 To 0 Step -1
                tsSelectColumns.DropDown.Items(i).Dispose()
            Next
            tsSelectColumns.DropDown.Items.Clear()
        End Set
    End Property

    <System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <System.ComponentModel.Browsable(False)> _
    Public Property DblFixedColumns() As DataGridViewColumn()
        Get
            Return m_fixedcols
        End Get
        Set(ByVal value As DataGridViewColumn())
            m_fixedcols = value
        End Set
    End Property

    <System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <System.ComponentModel.Browsable(False)> _
    Public Property DblFilterText() As String
        Get
            Return tsFilter.Text
        End Get
        Set(ByVal value As String)
            tsFilter.Text = value
        End Set
    End Property

    <System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <System.ComponentModel.Browsable(False)> _
    Public Property DblStatusText() As String
        Get
            Return Me.tsInfo.Text
        End Get
        Set(ByVal value As String)
            ' An empty or null value only hides the label and leaves its previous text in place.
            If String.IsNullOrEmpty(value) Then
                Me.tsInfo.Visible = False
            Else
                Me.tsInfo.Text = value
                Me.tsInfo.Visible = True
            End If
        End Set
    End Property

    Public Sub DblSetRecordCountStatusText(ByVal rc As Integer)
        DblStatusText = DblFormatRecordCount(rc)
    End Sub

    Public Sub DblSetRecordCountStatusText(ByVal t As String)
        DblStatusText = t
    End Sub

    Public Sub DblAddItem(ByVal item As ToolStripItem)
        ts.Items.Add(item)
    End Sub

    Private Sub DblNotifyFilterChanged()
        Dim s As String = tsFilter.Text
        ' m_lflt starts as Nothing, so the first notification always raises the event, even for
        ' empty text. After that, a case-sensitive comparison against the last reported text
        ' suppresses repeats.
        If m_lflt IsNot Nothing AndAlso 0 = String.Compare(s, m_lflt) Then Exit Sub
        m_lflt = s
        RaiseEvent DblFilterTextChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub flt_KeyDown(ByVal sender As Object, ByVal e As EventArgs) Handles tsFilter.ProcessReturnKey
        DblNotifyFilterChanged()
    End Sub

    Private Sub tsFilterBt_Click(ByVal sender As Object, ByVal e As EventArgs) Handles tsFilterBt.Click
        DblNotifyFilterChanged()
    End Sub

    Private Sub tsSelectColumns_DropDownOpening(ByVal sender As Object, ByVal e As EventArgs) Handles tsSelectColumns.DropDownOpening
        ' The chooser is built lazily, only while the drop-down is empty. The column control is
        ' wrapped in a host inside a new drop-down, which replaces the old one, and the old
        ' drop-down is then disposed.
        If tsSelectColumns.DropDown.Items.Count = 0 Then
            Dim ctl As New DblDataGridViewColumnsCtl
            ctl.DblSetupColumns(Me.m_dgv, Me.m_fixedcols)
            Dim th As New ToolStripControlHost(ctl)
            th.AutoSize = True
            Dim tt As New ToolStripDropDown
            tt.Items.Add(th)
            Dim oldtt As ToolStripDropDown = tsSelectColumns.DropDown
            tsSelectColumns.DropDown = tt
            If oldtt IsNot Nothing AndAlso oldtt IsNot tt Then oldtt.Dispose()
        End If
    End Sub

End Class
