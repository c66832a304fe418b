' Builds a drop-down list control on TListControl that hands all editing to an inner control, ddl,
' and mirrors several of its settings as designer properties. Selection events from ddl push the
' new value through UpdateValueFromControl. Setters that change the selection in code set
' m_ValueChanging around the change, so HandleSelectionChange passes False in that case.
' UpdateList rebuilds the drop-down from m_Items and, when only list entries are allowed,
' preselects the null item or the first entry.
Imports System.ComponentModel

Namespace trig.windows
Partial Public Class TCombobox
    Inherits TListControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        InitInstance()
    End Sub

    ''' <summary>
    ''' True only while a property setter is changing ddl, so selection events raised in the
    ''' meantime are flagged as programmatic.
    ''' </summary>
    Private m_ValueChanging As Boolean = False

    ''' <summary>
    ''' Width requested through DropDownWidth; 0 means follow the control's own width.
    ''' </summary>
    Private m_ddw As Integer

    Private Sub InitInstance()
        SetInnerControl(ddl)
        ddl.AutoComplete = True
        ddl.LimitToList = True
    End Sub

    <DefaultValue(True), Category("Behavior")> _
    Public Property LimitToList() As Boolean
        Get
            Return ddl.LimitToList
        End Get
        Set(ByVal Value As Boolean)
            ddl.LimitToList = Value
        End Set
    End Property

    <DefaultValue(GetType(CharacterCasing), "Normal"), Category("Behavior")> _
    Public Property CharacterCasing() As CharacterCasing
        Get
            Return ddl.CharacterCasing
        End Get
        Set(ByVal Value As CharacterCasing)
            ddl.CharacterCasing = Value
        End Set
    End Property

    <Category("Behavior"), DefaultValue(0)> _
   Public Property MaxLength() As Integer
        Get
            Return ddl.MaxLength
        End Get
        Set(ByVal Value As Integer)
            ddl.MaxLength = Value
        End Set
    End Property

    <Category("Behavior"), DefaultValue(0)> _
   Public Property DropDownWidth() As Integer
        Get
            Return m_ddw
        End Get
        Set(ByVal Value As Integer)
            m_ddw = Value
            ' Zero or negative means automatic. Setting -5 stores 0 and copies the control's
            ' current Width to the drop-down, and that value is not updated if the control is
            ' resized later.
            If Value <= 0 Then
                m_ddw = 0
                ddl.DropDownWidth = Me.Width
            Else
                m_ddw = Value
                ddl.DropDownWidth = Value
            End If
        End Set
    End Property

    <Browsable(False), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property TValue() As Object
        Get
            Return MyBase.TValue
        End Get
        Set(ByVal Value As Object)
            m_ValueChanging = True
            MyBase.TValue = Value
            m_ValueChanging = False
        End Set
    End Property

    <Browsable(False), _
     DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property TValueText() As String
        Get
            ' With no selected item this returns the free text typed into ddl. Otherwise it
            ' returns the selected TListItem's Text.
            If ddl.SelectedItem Is Nothing Then
                Return ddl.Text
            Else
                Return CType(ddl.SelectedItem, TListItem).Text
            End If
        End Get
        Set(ByVal Value As String)
            ' Free text only makes sense when entries outside the list are allowed. The selection
            ' is cleared first so the assigned text stands on its own.
            If LimitToList Then
                Throw New InvalidOperationException("[TValueText] can only be changed when [LimitToList] is False")
            End If
            m_ValueChanging = True
            ddl.SelectedItem = Nothing
            ddl.Text = Value
            m_ValueChanging = False
        End Set
    End Property

    Private Function ShouldSerializeTValueText() As Boolean
        ' Follows the designer's ShouldSerialize naming, so TValueText is written out only when
        ' free text is allowed and some text is present.
        Return Not LimitToList And Len(ddl.Text) <> 0
    End Function

    Protected Overrides Sub OnTAccessModeChanged(ByVal e As EventArgs)
        MyBase.OnTAccessModeChanged(e)
        ddl.ReadOnly = TReadOnly
    End Sub

    Public Overrides Property SelectedIndex() As Integer
        Get
            Return ddl.SelectedIndex
        End Get
        Set(ByVal Value As Integer)
            m_ValueChanging = True
            ddl.SelectedIndex = Value
            m_ValueChanging = False
        End Set
    End Property

    Protected Overrides Sub UpdateList()
        ddl.Items.Clear()
        If m_Items Is Nothing Then Exit Sub
        ' Whether the null entry is included follows TNull on every rebuild. With LimitToList on,
        ' TNull off and three items, item 0 ends up selected.
        m_Items.IncludeNullItem = TNull
        ddl.Items.AddRange(m_Items.ToArray)
        If ddl.LimitToList Then
            If m_Items.IncludeNullItem Then
                SelectedItem = m_Items.NullItem
            ElseIf m_Items.Count > 0 Then
                SelectedItem = m_Items.Item(0)
            End If
        End If
    End Sub

    Private Sub ddl_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles ddl.KeyDown
        ' For a nullable, list-limited box, Delete, Backspace and Space select the null entry and
        ' commit it at once. Setting Handled stops ddl from processing the key itself.
        If TNull AndAlso ddl.LimitToList Then
            If e.KeyCode = Keys.Delete OrElse e.KeyCode = Keys.Back OrElse e.KeyCode = Keys.Space Then
                SelectedItem = NullItem
                UpdateValueFromControl(True)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub HandleSelectionChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddl.SelectedIndexChanged, ddl.SelectionChangeCommitted
        ' Handles both SelectedIndexChanged and SelectionChangeCommitted, so a single user pick
        ' can call UpdateValueFromControl twice.
        UpdateValueFromControl(Not m_ValueChanging)
    End Sub

    Protected Overrides Sub OnValidated(ByVal e As EventArgs)
        ' Commits the control's current value before the base class raises Validated, so listeners
        ' see the final value.
        UpdateValueFromControl(True)
        MyBase.OnValidated(e)
    End Sub

End Class
End Namespace
