' Extends the standard combo box with a read-only mode, a LimitToList switch between a fixed list
' and an editable box, type-ahead search over the items, and owner-drawn rows with several
' columns. The property setters call ResetDrawMode, which turns on owner drawing when columns
' exist or when LimitToList and AutoComplete are both on. In list mode, OnKeyPress builds a typed
' prefix in m_AutoCompleteText, timed by m_AutoCompleteTicks, and selects the first match through
' FindItem. OnDrawItem then draws each column through DrawColumnText and
' GetItemColumnTextInternal, which put the matched prefix in brackets. In editable mode, OnKeyDown
' sets m_InEdit so that OnTextChanged can complete the typed text against the items.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Drawing.Design
Imports System.Text

Namespace trig.windows
Public Class TBaseCombobox
    Inherits ComboBox

    ''' <summary>
    ''' Lower bound, in pixels, for columns without their own width when OnDrawItem shares out the
    ''' rest of the drop-down width.
    ''' </summary>
    Const MinColWidth As Integer = 10

    ''' <summary>
    ''' Holds one column's text split against the typed autocomplete prefix: matched is the item's
    ''' own characters that agree with the prefix, ignoring case, and suffix is the rest of the item
    ''' text.
    ''' </summary>
    Private Structure AutocompleteColumnText
        Public matched As String
        Public unmatched As String
        Public suffix As String

        ''' <summary>
        ''' Puts the matched part in square brackets before the suffix, so matched "Ap" and suffix
        ''' "ple" give "[Ap]ple". With nothing matched, only the suffix is returned.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder()
            If Len(matched) > 0 Then
                sb.Append("["c)
                sb.Append(matched)
                sb.Append("]"c)
            End If
            sb.Append(suffix)
            Return sb.ToString()
        End Function

        Public ReadOnly Property MatchedRange() As CharacterRange
            Get
                ' Starts at 1 so the range skips the opening bracket that ToString writes before
                ' the matched text.
                Dim cr As New CharacterRange(1, Len(matched))

                Return cr
            End Get
        End Property
    End Structure

    Const WM_KEYDOWN As Integer = &H100
    Const WM_LBUTTONDOWN As Integer = &H201
    Const WM_LBUTTONDBLCLK As Integer = &H203
    ''' <summary>
    ''' Milliseconds allowed between keystrokes. After a longer pause, the next keypress starts a
    ''' new autocomplete prefix instead of extending the old one.
    ''' </summary>
    Const AutoCompleteWaitTicks As Integer = 3000

    Private m_hlbrush As Brush
    Private m_Readonly As Boolean = False
    Private m_AutoComplete As Boolean = False
    Private m_LimitToList As Boolean = True
    Private m_CharacterCasing As CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
    Private m_NormalColor As Color
    Private m_DisabledColor As Color
    Private m_AutoCompleteText As String
    ''' <summary>
    ''' TickCount of the last autocomplete keypress, or -1 after a reset, so that the next key
    ''' always starts a new prefix.
    ''' </summary>
    Private m_AutoCompleteTicks As Integer
    ''' <summary>
    ''' True while the user types in editable mode. OnTextChanged completes text only while it is
    ''' set.
    ''' </summary>
    Private m_InEdit As Boolean = False
    Private m_Columns As New TColumnList(Me)

    Public Sub New()
        MyBase.New()
        ' Keeps the initial back color so that ReadOnly can restore it after switching to the
        ' disabled color.
        m_NormalColor = BackColor
        m_DisabledColor = SystemColors.Control
        m_hlbrush = New SolidBrush(Color.FromArgb(50, 255, 255, 255))
        ' Goes through the setter so that the drop-down style and draw mode match the default list
        ' mode; setting the field alone would not do that.
        LimitToList = True
    End Sub

    Private Sub TBaseCombobox_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Disposes each column, walking from the end of the list.
        For idx As Integer = m_Columns.Count - 1 To 0 Step -1
            m_Columns.Item(idx).Dispose()
        Next
        m_hlbrush.Dispose()
    End Sub

    <Category("SYSATRO"), DefaultValue(False)> _
    Public Property [ReadOnly]() As Boolean
        Get
            Return m_Readonly
        End Get
        Set(ByVal Value As Boolean)
            m_Readonly = Value
            ' A read-only box is also taken out of the tab order.
            TabStop = Not Value
            If Value = True Then
                BackColor = m_DisabledColor
            Else
                BackColor = m_NormalColor
            End If
        End Set
    End Property

    <Category("SYSATRO"), DefaultValue(False)> _
    Public Property AutoComplete() As Boolean
        Get
            Return m_AutoComplete
        End Get
        Set(ByVal Value As Boolean)
            m_AutoComplete = Value
            ResetDrawMode()
        End Set
    End Property

    <Category("SYSATRO"), DefaultValue(True)> _
    Public Property LimitToList() As Boolean
        Get
            Return m_LimitToList
        End Get
        Set(ByVal Value As Boolean)
            m_LimitToList = Value
            ' List mode uses the non-editable style and resets the timer, so the first key starts
            ' a new prefix. Editable mode drops any pending edit flag.
            If m_LimitToList = True Then
                DropDownStyle = ComboBoxStyle.DropDownList
                m_AutoCompleteTicks = -1
            Else
                DropDownStyle = ComboBoxStyle.DropDown
                m_InEdit = False
            End If
            ResetDrawMode()
        End Set
    End Property

    <Category("SYSATRO"), DefaultValue(GetType(CharacterCasing), "Normal")> _
    Public Property CharacterCasing() As CharacterCasing
        Get
            Return m_CharacterCasing
        End Get
        Set(ByVal Value As CharacterCasing)
            m_CharacterCasing = Value
        End Set
    End Property

    Private Sub ResetDrawMode()
        ' Owner drawing is needed to lay out columns or to show the bracketed prefix in list mode;
        ' otherwise the stock drawing is used.
        If m_Columns.Count > 0 OrElse (m_LimitToList AndAlso m_AutoComplete) Then
            DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Else
            DrawMode = System.Windows.Forms.DrawMode.Normal
        End If
    End Sub

    ' Set to nothing to eat message when readonly
    Public Overloads Overrides Function PreProcessMessage(ByRef msg As Message) As Boolean
        Dim key As Integer = msg.WParam.ToInt32
        ' When read-only, key-down messages are swallowed by returning True, except for three key
        ' codes, which still reach the base class.
        If m_Readonly AndAlso (msg.Msg = WM_KEYDOWN) Then
            If Not ((key = 9) Or (key = 37) Or (key = 39)) Then
                Return True
            End If
        End If

        Return MyBase.PreProcessMessage(msg)
    End Function

    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        ' Set to nothing to eat message when readonly
        If m_Readonly Then
            ' While read-only, left-button presses and double clicks are dropped so the mouse
            ' cannot open or change the list. All other messages pass through.
            If (m.Msg = WM_LBUTTONDOWN) Then
                Exit Sub
            ElseIf (m.Msg = WM_LBUTTONDBLCLK) Then
                Exit Sub
            Else
                MyBase.WndProc(m)
            End If
        Else
            MyBase.WndProc(m)
        End If
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim s As String

        If Not m_LimitToList Then
            ' In editable mode, letters are converted to the chosen casing and put in place of the
            ' current selection instead of the typed character. Other characters take the normal
            ' path.
            If (m_CharacterCasing <> System.Windows.Forms.CharacterCasing.Normal AndAlso Char.IsLetter(e.KeyChar)) Then
                Dim tempchar As Char
                If m_CharacterCasing = System.Windows.Forms.CharacterCasing.Lower Then
                    tempchar = Char.ToLower(e.KeyChar)
                Else
                    tempchar = Char.ToUpper(e.KeyChar)
                End If
                SelectedText = tempchar
                e.Handled = True
            Else
                MyBase.OnKeyPress(e)
            End If
        Else
            Dim itemIndex As Integer = -1

            ' When Enter is pressed on an open list, the highlighted item is remembered. After the
            ' base handler runs, that item is set again and the typed prefix is cleared.
            If m_AutoComplete AndAlso e.KeyChar = Chr(Keys.Enter) AndAlso DroppedDown Then
                itemIndex = SelectedIndex
            End If

            MyBase.OnKeyPress(e)

            If itemIndex >= 0 Then
                m_AutoCompleteText = String.Empty
                SelectedIndex = itemIndex
            End If

            If Not (e.Handled) AndAlso m_AutoComplete Then
                ' Backspace clears the whole prefix rather than one character.
                If e.KeyChar = Chr(Keys.Back) Then
                    m_AutoCompleteText = String.Empty
                    e.Handled = True
                Else
                    Dim currentTicks As Integer = Environment.TickCount
                    Dim index As Integer

                    ' A key within the wait window extends the prefix; after a pause or a reset to
                    ' -1, it starts a new one. For example, "b" then "r" typed one second apart
                    ' search for "br", while the same keys four seconds apart search for "r"
                    ' alone.
                    If ((m_AutoCompleteTicks <> -1) AndAlso ((CLng(currentTicks) - m_AutoCompleteTicks) < AutoCompleteWaitTicks)) Then
                        s = m_AutoCompleteText & e.KeyChar
                    Else
                        s = e.KeyChar
                    End If

                    index = FindItem(s)

                    ' The prefix only grows when some item matches, so a key with no match is
                    ' dropped, yet the timer still restarts from it.
                    If index >= 0 Then
                        SelectedIndex = index
                        m_AutoCompleteText = s
                    End If
                    m_AutoCompleteTicks = currentTicks
                    ' Repaints so that the edit portion shows the new bracketed prefix. Marking
                    ' the key handled keeps the base control from also acting on it.
                    Invalidate()
                    e.Handled = True
                End If
            End If
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If Not m_LimitToList Then
            ' In editable mode, keys that remove text turn completion off, so a deletion is not
            ' undone at once by a new match. Any other key turns completion on.
            Select Case (e.KeyCode)
                Case Keys.Escape, Keys.Back, Keys.Delete
                    m_InEdit = False
                Case Else
                    m_InEdit = True
            End Select
        Else
            Select Case e.KeyCode
                ' In list mode, the same keys discard the prefix and the timer.
                Case Keys.Escape, Keys.Back, Keys.Delete
                    m_AutoCompleteText = String.Empty
                    m_AutoCompleteTicks = -1
                    Invalidate()
                Case Else
            End Select
        End If

        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        If (Not m_LimitToList And m_InEdit) Then
            Dim currentText As String = Me.Text

            If (Len(currentText) <> 0) Then
                ' If an item starts with the typed text, that item is selected and the characters
                ' beyond the typed ones are highlighted, so further typing replaces them. m_InEdit
                ' is cleared during the SelectedIndex change so the text change that it raises
                ' does not start completion again. For example, typing "ap" with an item "apple"
                ' shows "apple" with "ple" selected.
                Dim index As Integer = FindItem(currentText)
                If index >= 0 Then
                    m_InEdit = False
                    SelectedIndex = index
                    m_InEdit = True

                    Me.Select(currentText.Length, Me.Text.Length)
                End If
            End If
        End If
        MyBase.OnTextChanged(e)
    End Sub

    Protected Overrides Sub OnValidated(ByVal e As EventArgs)
        If Not m_LimitToList Then
            ' In editable mode, leaving the control selects the item whose text equals the entered
            ' text exactly, or no item (-1) when there is none.
            SelectedIndex = FindStringExact(Text)
        End If

        ' Leaving the control in list mode also drops a pending prefix and repaints without the
        ' brackets.
        If (m_LimitToList AndAlso m_AutoComplete AndAlso Len(m_AutoCompleteText) <> 0) Then
            m_AutoCompleteText = String.Empty
            m_AutoCompleteTicks = -1
            Invalidate()
        End If

        MyBase.OnValidated(e)
    End Sub

    ''' <summary>
    ''' Columns Collection
    ''' </summary>
    <Category("SYSATRO"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Editor(GetType(CollectionEditor), GetType(UITypeEditor))> _
    Public ReadOnly Property Columns() As TColumnList
        Get
            Return m_Columns
        End Get
    End Property

    ''' <summary>
    ''' Friend hook that re-evaluates the draw mode, which depends on the column count.
    ''' </summary>
    Friend Sub ColumnListChanged()
        ResetDrawMode()
    End Sub

    Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
        Dim framePen As Pen
        Dim itemBrush As Brush
        Dim cellRect As RectangleF

        e.DrawBackground()

        ' A negative index means no item is being drawn, so only the background and the focus
        ' rectangle are painted.
        If e.Index < 0 Then
            e.DrawFocusRectangle()
            MyBase.OnDrawItem(e)
            Exit Sub
        End If

        itemBrush = New SolidBrush(e.ForeColor)
        framePen = SystemPens.WindowFrame

        cellRect.Y = e.Bounds.Y
        cellRect.Height = e.Bounds.Height
        cellRect.X = e.Bounds.X

        Dim columnIndex As Integer = 0
        ' Without columns, the whole item is drawn as one cell from its text.
        If (m_Columns.Count = 0) Then
            DrawColumnText(e, 0, Nothing, itemBrush, cellRect)
        Else
            Dim totalFixed As Integer = 0, noWidth As Integer = 0
            Dim cw As Integer
            Dim lastVisible As Integer = -1
            ' Finds the last visible column, which stretches to the right edge and gets no
            ' separator line after it.
            For idx As Integer = m_Columns.Count - 1 To 0 Step -1
                If m_Columns.Item(idx).Visible Then
                    lastVisible = idx
                    Exit For
                End If
            Next

            For Each col As TColumn In m_Columns
                If col.Visible Then
                    If col.Width > 0 Then
                        totalFixed += col.Width
                    Else
                        noWidth += 1
                    End If
                End If
            Next
            ' Visible columns without a width share what is left of DropDownWidth after the fixed
            ' widths and 32, each getting at least MinColWidth. For example, width 300 with fixed
            ' widths 100 and 68 and two columns without a width gives (300-168-32)\2 = 50 each.
            If noWidth > 0 Then
                cw = DropDownWidth - totalFixed - 32
                cw \= noWidth
                If cw < MinColWidth Then cw = MinColWidth
            End If

            For Each col As TColumn In m_Columns
                With col
                    If .Visible Then
                        Dim colWidth As Integer = .Width
                        If colWidth <= 0 Then colWidth = cw
                        ' The last visible column fills out to the item's right edge, but is never
                        ' narrower than its computed width.
                        If columnIndex = lastVisible Then
                            cellRect.Width = e.Bounds.Right - cellRect.X
                            If cellRect.Width < colWidth Then cellRect.Width = colWidth
                        Else
                            cellRect.Width = colWidth
                        End If

                        DrawColumnText(e, columnIndex, col, itemBrush, cellRect)

                        ' Moves past the cell and, between visible columns, past a one-pixel gap
                        ' holding a frame-colored separator line. Drawing stops once the next cell
                        ' would start outside the item.
                        cellRect.X += colWidth
                        If columnIndex < lastVisible Then
                            cellRect.X += 1
                            e.Graphics.DrawLine(framePen, cellRect.X, cellRect.Y, cellRect.X, cellRect.Bottom)
                            cellRect.X += 1
                        End If

                        If cellRect.X > e.Bounds.Right Then Exit For
                    End If
                End With
                ' Hidden columns are counted too, so columnIndex stays the column's position in
                ' the list and matches lastVisible.
                columnIndex += 1
            Next
        End If
        itemBrush.Dispose()

        e.DrawFocusRectangle()
    End Sub

    Private Sub DrawColumnText(ByVal e As DrawItemEventArgs, ByVal columnIndex As Integer, ByVal col As TColumn, ByVal brush As Brush, ByVal r As RectangleF)
        Dim textMatch As AutocompleteColumnText = GetItemColumnTextInternal(e, columnIndex, col)
        ' NOTE: AutocompleteColumnText is a value type, so methods called on the variable will not 
        '   modify the original, but modify a copy created when passing ByVal to methods.  Since each 
        '   invokation of GetItemColumnText returns an object we can modify with imunity, and this 
        '   object is not referenced anywhere else, another copy is never created on invoking a method 
        '   on this variable.  Only use properties and methods on this variable that do not
        '   modify it, or you will get unexpected results.

        Dim t As String = textMatch.ToString
        ' Empty text means there is nothing to draw.
        If (Len(t) = 0) Then
            Exit Sub
        End If

        Dim f As Font = Nothing
        Dim s As StringFormat = Nothing

        ' A column's own font and format are used first. Otherwise the item's font and the generic
        ' default format apply.
        If Not (col Is Nothing) Then
            f = col.Font
            s = col.StringFormat
        End If

        If (f Is Nothing) Then
            f = e.Font
        End If

        If s Is Nothing Then
            s = StringFormat.GenericDefault
        End If

        ' Draws with a private copy of the format and disposes it here, so the column's format and
        ' the shared format are never disposed.
        s = New StringFormat(s)
        e.Graphics.DrawString(t, f, brush, r, s)
        s.Dispose()
    End Sub

    Private Function GetItemColumnTextInternal(ByVal e As DrawItemEventArgs, ByVal columnIndex As Integer, ByVal col As TColumn) As AutocompleteColumnText
        Dim result As AutocompleteColumnText
        Dim t As String = GetItemColumnText(e.Index, columnIndex, col)

        result.suffix = t

        Dim acl As Integer = Len(m_AutoCompleteText)
        Dim tl As Integer = Len(t)

        ' Prefix highlighting applies only while the edit portion is painted, autocomplete is on
        ' and the prefix is no longer than the text. The loop counts leading characters that are
        ' equal, ignoring case. For example, prefix "APx" against "Apple" matches 2, giving
        ' matched "Ap" and suffix "ple", which is drawn as "[Ap]ple".
        If (m_AutoComplete AndAlso acl > 0 AndAlso acl <= tl AndAlso (e.State And DrawItemState.ComboBoxEdit) <> 0) Then
            Dim j As Integer = 0
            For i As Integer = 0 To acl - 1 Step 1
                If (Char.ToLower(m_AutoCompleteText.Chars(i)) <> Char.ToLower(t.Chars(i))) Then
                    Exit For
                End If
                j += 1
            Next
            If (j = 0) Then
                result.unmatched = m_AutoCompleteText
            Else
                result.matched = t.Substring(0, j)
                If (j < tl) Then
                    result.suffix = t.Substring(j)
                Else
                    result.suffix = String.Empty
                End If
                result.unmatched = t.Substring(j)
            End If
        Else
            ' Otherwise the full text is drawn without brackets as the suffix.
            result.matched = String.Empty
            If m_AutoComplete Then
                result.unmatched = m_AutoCompleteText
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Overridable source of cell text. A TListItem gives per-column text when a column is passed;
    ''' any other item, or a call without a column, uses ToString, and a null item yields Nothing.
    ''' </summary>
    Protected Overridable Function GetItemColumnText(ByVal itemIndex As Integer, ByVal columnIndex As Integer, ByVal col As TColumn) As String
        Dim itemInternal As Object = Me.Items.Item(itemIndex)
        Dim item As TListItem

        If Not (col Is Nothing) AndAlso TypeOf itemInternal Is TListItem Then
            item = DirectCast(itemInternal, TListItem)
            Return item(columnIndex, col, m_Columns)
        End If

        If (itemInternal Is Nothing) Then
            Return Nothing
        End If

        Return itemInternal.ToString()
    End Function

    ''' <summary>
    ''' Scans the items from startIndex to lastIndex inclusive. Returns the first item where any
    ''' column's text starts with the given text, ignoring case, or -1. Empty cell text never
    ''' matches.
    ''' </summary>
    Protected Overridable Overloads Function FindItem(ByVal text As String, ByVal startIndex As Integer, ByVal lastIndex As Integer) As Integer
        For itemIndex As Integer = startIndex To lastIndex Step 1
            Dim columnIndex As Integer = 0
            For Each col As TColumn In m_Columns
                Dim itemColumnText As String = GetItemColumnText(itemIndex, columnIndex, col)
                If (Len(itemColumnText) <> 0 AndAlso itemColumnText.Length >= text.Length AndAlso _
                    0 = String.Compare(itemColumnText.Substring(0, text.Length), text, True)) Then
                    Return itemIndex
                End If
                columnIndex += 1
            Next
        Next

        Return -1
    End Function

    Protected Overridable Overloads Function FindItem(ByVal text As String, ByVal startIndex As Integer) As Integer
        ' With at most one column, the built-in FindString is used. Otherwise the search starts at
        ' startIndex and wraps to the top, so each item is tried once. For example, with 10 items
        ' and startIndex 7, items 7 to 9 are checked, then 0 to 6.
        If (m_Columns.Count <= 1) Then
            Return FindString(text, startIndex)
        End If

        If (Len(text) = 0) Then
            Return -1
        End If

        Dim index As Integer

        index = FindItem(text, startIndex, Items.Count - 1)
        If (index >= 0) Then
            Return index
        End If

        If (startIndex > 0) Then
            Return FindItem(text, 0, startIndex - 1)
        End If

        Return -1
    End Function

    Protected Overridable Overloads Function FindItem(ByVal text As String) As Integer
        If (m_Columns.Count <= 1) Then
            Return FindString(text)
        End If

        ' Starts at the current selection, or at the first item when nothing is selected, so the
        ' current item is tried before the ones after it.
        Dim startIndex As Integer = SelectedIndex
        If (startIndex < 0) Then
            startIndex = 0
        End If

        Return FindItem(text, startIndex)
    End Function

End Class
End Namespace
