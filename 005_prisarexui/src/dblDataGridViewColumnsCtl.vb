' Shows one check box per grid column, except excluded ones, stacked vertically; the control
' resizes itself to fit them. Checking or unchecking a box toggles its column's visibility. The
' m_rev flag keeps the handler inert while the boxes are rebuilt and initialised from current
' visibility.
Option Explicit On
Option Strict On

Public Class DblDataGridViewColumnsCtl

    Public Event DblCurrentValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    Private m_flst As New List(Of CheckBox)
    ''' <summary>
    ''' False during setup so that setting Checked does not flip column visibility.
    ''' </summary>
    Private m_rev As Boolean
    Private m_dgv As DataGridView

    Public Sub New()
        InitializeComponent()
        Me.SetStyle(ControlStyles.SupportsTransparentBackColor, True)
        Me.BackColor = Color.Transparent
        Me.Padding = New Padding(6)
    End Sub

    Public Sub DblSetupColumns(ByVal dgv As DataGridView, ByVal excludedColumns As DataGridViewColumn())
        m_rev = False
        m_dgv = dgv
        Try
            Dim f As CheckBox
            ' Boxes from a previous setup are removed from their parent and disposed before new
            ' ones are built.
            For Each f In m_flst
                If f.Parent IsNot Nothing Then
                    f.Parent.Controls.Remove(f)
                    f.Dispose()
                End If
            Next
            m_flst.Clear()

            Dim c As DataGridViewColumn
            For Each c In m_dgv.Columns
                ' Exclusion is by column reference; a null array excludes nothing.
                If excludedColumns Is Nothing OrElse Array.IndexOf(Of DataGridViewColumn)(excludedColumns, c) < 0 Then
                    f = New CheckBox
                    f.Text = c.HeaderText
                    f.Tag = c
                    f.BackColor = Color.Transparent
                    f.Checked = c.Visible
                    f.AutoSize = True
                    f.Padding = New Padding(3)
                    AddHandler f.CheckedChanged, AddressOf DblHandleCheckedChanged
                    m_flst.Add(f)
                    Me.Controls.Add(f)

                End If
            Next
            DblLayout()

        Finally
            ' Re-enabled in Finally, so the handler works even if setup failed partway.
            m_rev = True
        End Try
    End Sub

    ''' <summary>
    ''' Unions from an empty rectangle at the origin, so the height includes the top padding.
    ''' Example: padding 6 and three boxes 23 high sit at y 6, 29 and 52; the union bottom is 75,
    ''' giving height 81.
    ''' </summary>
    Private Sub DblLayout()
        Dim pad As Padding = Me.Padding
        Dim pos As Point = New Point(pad.Left, pad.Top)
        Dim bounds As Rectangle
        For Each f As CheckBox In m_flst
            f.Location = pos
            bounds = Rectangle.Union(bounds, f.Bounds)
            pos.Y += f.Height
        Next
        Me.Size = New Size(bounds.Right + pad.Right, bounds.Height + pad.Bottom)
    End Sub

    Private Sub DblHandleCheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If m_rev = False Then Exit Sub
        Dim c As DataGridViewColumn = CType(CType(sender, CheckBox).Tag, DataGridViewColumn)
        ' Toggles rather than copying Checked, relying on box and column having started in sync.
        c.Visible = Not (c.Visible)
    End Sub
End Class
