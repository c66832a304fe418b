' Base list control that keeps its selection and its inherited TValue in step through a
' TListItemCollection. Selection changes reach the value through UpdateValueFromControl, which
' maps the null item or an empty selection to Nothing. Assigning TValue stores the value, then
' UpdateControlFromValue selects the item that is the value itself or whose value matches the
' value's formatted text. m_ValueItem remembers the last synchronised item so an unchanged
' selection is not written back. Here SelectedIndex always reads -1 and UpdateList does nothing,
' so a derived control overrides them to show a real list.
Imports System.ComponentModel
Imports trig
Namespace trig.windows
Public Class TListControl

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

    End Sub

    Public Overrides Sub TInitControl(ByVal context As TWindowsContext)
        MyBase.TInitControl(context)
    End Sub

    '   ********************************************************
    '   3.) UPDATE PROCESSING
    '   ********************************************************
    '
    Protected m_Items As TListItemCollection

    '   3.1 Values from the control to the container property
    '---------------------------------------------------------
    Protected Sub UpdateValueFromControl(ByVal userChange As Boolean)
        Dim plsti As TListItem
        plsti = Me.SelectedItem
        ' Compares references, so choosing the item already synchronised does not report the same
        ' value again.
        If plsti Is m_ValueItem Then Exit Sub
        ' No selection and the null item both stand for an empty value.
        If plsti Is Nothing OrElse plsti Is Me.m_Items.NullItem Then
            SetValue(Nothing, userChange)
        Else
            SetValue(plsti.Value, userChange)
        End If
        ' Remembered after SetValue so the next call can detect an unchanged selection.
        m_ValueItem = plsti
    End Sub

    '   3.2 Values from the container property to the controls
    '---------------------------------------------------------
    Private m_ValueItem As TListItem

    Private Sub UpdateControlFromValue()
        ' Before Items is assigned there is nothing to select, and m_ValueItem stays unchanged.
        If m_Items Is Nothing Then Exit Sub

        Dim val As Object
        val = TValue
        ' A TListItem passed as the value is selected directly by reference, with no text lookup.
        If TypeOf val Is TListItem Then
            m_ValueItem = CType(val, TListItem)
            Me.SelectedItem = m_ValueItem
            Return
        End If

        Dim fmt As String
        Dim t As String
        fmt = TFormatString
        ' A format string turns the value into lookup text, e.g. "{0:D3}" with 7 gives "007".
        ' Without one, NStr is used. The text is matched case-sensitively against item values, and
        ' when nothing matches the selection is cleared.
        If Len(fmt) Then t = (String.Format(fmt, val)) Else t = NStr(val)
        ' m_ValueItem is set before SelectedItem, so if the selection change leads to
        ' UpdateValueFromControl, that call sees the same item and exits instead of writing the
        ' value back.
        m_ValueItem = m_Items.FindItemByValue(t, False)
        Me.SelectedItem = m_ValueItem

    End Sub

    Public Overrides Property TValue() As Object
        Get
            Return MyBase.TValue
        End Get
        Set(ByVal value As Object)
            ' Stored as a non-user change first, so the item lookup reads the new value.
            SetValue(value, False)
            UpdateControlFromValue()
        End Set
    End Property


    '   *********************************************
    '   4) CONTROL REFERENCE
    '   *********************************************
    '
    '   m_NullItemText
    '   TNullItemText
    '   --------------------------------------------
    '   Items.NullItem.Text
    '   SelectedItem
    '   --------------------------------------------
    Private m_NullItemText As String = String.Empty

    <Category("TRIG"), Browsable(True), DefaultValue("")> _
    Public Property TNullItemText() As String
        Get
            Return m_NullItemText
        End Get
        Set(ByVal Value As String)
            ' Nothing is stored as an empty string so the null item text is never Nothing.
            If Value Is Nothing Then
                m_NullItemText = String.Empty
            Else
                m_NullItemText = Value
            End If
            ' Updates the current collection at once; the Items setter copies the text into later
            ' collections.
            If Me.m_Items IsNot Nothing Then
                m_Items.NullItemText = m_NullItemText
            End If
        End Set
    End Property

    Protected Overridable Sub UpdateList()
    End Sub

    '   TListControl.SelectedIndex
    '   TListControl.Items
    '   TListControl.NullItem
    '   TListControl.SelectedItem
    '   ----------------------------------------------


    '   10.1 Selected Index
    '
    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Property SelectedIndex() As Integer
        Get
            ' This base control has no real list, so SelectedItem returns Nothing here unless a
            ' subclass overrides this property.
            Return -1
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    '   10.2 Items of the list
    <Browsable(False), _
          DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property Items() As TListItemCollection
        Get
            Return m_Items
        End Get
        Set(ByVal Value As TListItemCollection)
            m_Items = Value
            ' The new collection gets the current null item text before UpdateList rebuilds the
            ' display.
            If m_Items IsNot Nothing Then m_Items.NullItemText = m_NullItemText
            UpdateList()
        End Set
    End Property

    '   10.4 NullItem
    '
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), _
     Browsable(False)> _
     Public ReadOnly Property NullItem() As TListItem
        Get
            If m_Items Is Nothing Then
                Return Nothing
            Else
                Return m_Items.NullItem
            End If
        End Get
    End Property
    '
    '   10.5 SelectedItem
    '   if Index -1 then Nothing else Items.Item(Index)
    '
    <Browsable(False), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property SelectedItem() As TListItem
        Get
            Dim ix As Integer
            ix = Me.SelectedIndex
            ' Out-of-range indexes give Nothing. With 3 items, index 3 or -1 returns Nothing.
            If m_Items Is Nothing OrElse ix < 0 OrElse ix >= m_Items.Count Then
                Return Nothing
            Else
                Return m_Items(ix)
            End If
        End Get
        Set(ByVal Value As TListItem)
            ' Nothing, or a control with no items, clears the selection with -1.
            If Me.m_Items Is Nothing OrElse Value Is Nothing Then
                Me.SelectedIndex = -1
            Else
                Me.SelectedIndex = m_Items.IndexOf(Value)
            End If

        End Set
    End Property

    '   *********************************************
    '   5.) New Empty Values
    '   *********************************************
    '
    '   If TNull is set new null values for the implicated properties
    '   must be created
    Protected Overrides Sub OnTNullChanged(ByVal e As System.EventArgs)
        ' A TNull change rebuilds the list so items depending on it are created again.
        UpdateList()
    End Sub

End Class
End Namespace
