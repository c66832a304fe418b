' Supplies the single hidden multiline textbox a TGrid uses to edit one cell's text at a time,
' through the ITGridEditControl contract. StartEdit decides the starting text from what triggered
' the edit, then sizes, shows and focuses the box. CommitEdit writes the text back through the
' grid's SetCellText, while AbortEdit and Hide drop it. The nested textbox raises KeyDown early
' for Return and Tab, so the KeyDown handler can commit on Return or pass navigation keys to the
' grid. The mbInEdit flag refuses a second StartEdit until the current edit ends.
Option Strict On
Imports System
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports trig
Imports trig.trig_lib

Namespace trig.windows

    Public Class TGridTextboxEditControl
        Implements ITGridEditControl

#Region "class CellEditControlTextbox Definition (private)"

        ''' <summary>
        ''' Textbox that raises its own KeyDown/KeyUp for Return and Tab during message
        ''' preprocessing, before the base class gets a chance to treat them as dialog keys.
        ''' </summary>
        Private Class CellEditControlTextbox
            Inherits Textbox
            Public Overrides Function PreProcessMessage(ByRef msg As System.Windows.Forms.Message) As Boolean
                Dim keyEventArgs As KeyEventArgs
                ' Every message other than WM_KEYDOWN and WM_KEYUP gets the base
                ' preprocessing, so mnemonics and dialog keys still work.
                If (msg.Msg = WinMessages.WM_KEYDOWN Or msg.Msg = WinMessages.WM_KEYUP) Then
                    ' wParam has the virtual key in its low word
                    keyEventArgs = New KeyEventArgs(CType(msg.WParam.ToInt32() And 65535, Keys))
                    ' Only Return and Tab are raised here; every other key continues through the
                    ' base preprocessing and normal dispatch.
                    If keyEventArgs.KeyCode = Keys.Return Or keyEventArgs.KeyCode = Keys.Tab Then
                        If (msg.Msg = WinMessages.WM_KEYDOWN) Then
                            MyBase.OnKeyDown(keyEventArgs)
                        ElseIf (msg.Msg = WinMessages.WM_KEYUP) Then
                            MyBase.OnKeyUp(keyEventArgs)
                        End If
                        ' A handler that set Handled (m_Textbox_KeyDown does this for Return)
                        ' makes the message count as consumed, so the base preprocessing never
                        ' sees it.
                        If (keyEventArgs.Handled) Then
                            Return True
                        End If
                    End If
                    Return MyBase.PreProcessMessage(msg)
                Else
                    Return MyBase.PreProcessMessage(msg)
                End If
            End Function
        End Class

#End Region

#Region "Members"

        ''' <summary>
        ''' Relays the inner textbox's TextChanged, with this edit control as sender.
        ''' </summary>
        Public Event TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Protected m_Grid As TGrid
        ''' <summary>
        ''' One textbox is created per grid and reused for every cell edited.
        ''' </summary>
        Private WithEvents m_Textbox As CellEditControlTextbox
        ''' <summary>
        ''' True from a successful StartEdit until CommitEdit, AbortEdit or Hide clears it.
        ''' </summary>
        Private mbInEdit As Boolean = False
        Private mbDrawBorder As Boolean = False
        Private miBorderWidth As Integer = 0
        Private m_BorderStyle As Border3DStyle
        Private m_CellBackColor As Color
        Private m_CellBackBrush As Brush
        ''' <summary>
        ''' True only when this class created the brush. The initial SystemBrushes.Window brush is
        ''' shared and must not be disposed here.
        ''' </summary>
        Private mbOwnBackBrush As Boolean
        Private m_CellAltBackColor As Color
        Private m_CellAltBackBrush As Brush
        Private mbOwnAltBackBrush As Boolean

#End Region

#Region " Constructor "
        ''' <summary>
        ''' Both back brushes start as the shared system window brush and are not owned, so Dispose
        ''' leaves them alone until a color setter replaces them.
        ''' </summary>
        Public Sub New(ByVal parentGrid As TGrid)

            m_Grid = parentGrid

            'Create a single instance of the textbox and set up its property
            m_Textbox = New CellEditControlTextbox()
            m_Textbox.Hide()
            m_Textbox.Multiline = True
            m_Textbox.BorderStyle = System.Windows.Forms.BorderStyle.None
            m_CellBackColor = SystemColors.Window
            m_CellBackBrush = SystemBrushes.Window
            mbOwnBackBrush = False
            ' The alternate row color defaults to the normal one, so odd rows look the same until
            ' CellAltBackColor is set.
            m_CellAltBackColor = m_CellBackColor
            m_CellAltBackBrush = m_CellBackBrush
            mbOwnAltBackBrush = False

            ' Handlers:
            AddHandler Me.m_Textbox.KeyDown, AddressOf Me.m_Textbox_KeyDown
            AddHandler Me.m_Textbox.TextChanged, AddressOf Me.m_Textbox_TextChanged

            'Add the controls to the grid
            m_Grid.Controls.Add(Me.m_Textbox)
            mbInEdit = False
        End Sub

        ''' <summary>
        ''' Unhooks the handlers before disposing the textbox, and disposes only the brushes this
        ''' class created. Afterwards Text returns Nothing and IsVisible returns False.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Handlers:
            RemoveHandler Me.m_Textbox.KeyDown, AddressOf Me.m_Textbox_KeyDown
            RemoveHandler Me.m_Textbox.TextChanged, AddressOf Me.m_Textbox_TextChanged

            Me.m_Textbox.Dispose()
            Me.m_Textbox = Nothing
            If Me.mbOwnBackBrush Then Me.m_CellBackBrush.Dispose()
            If Me.mbOwnAltBackBrush Then Me.m_CellAltBackBrush.Dispose()

        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property Grid() As TGrid Implements ITGridEditControl.Grid
            Get
                Return Me.m_Grid
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                If m_Textbox Is Nothing Then Return Nothing
                Return m_Textbox.Text
            End Get

        End Property
        Public Property DrawBorder() As Boolean
            Get
                Return mbDrawBorder
            End Get
            Set(ByVal Value As Boolean)
                mbDrawBorder = Value
            End Set
        End Property
        Public Property BorderWidth() As Integer
            Get
                Return miBorderWidth
            End Get
            Set(ByVal Value As Integer)
                miBorderWidth = Value
            End Set
        End Property
        Public Property BorderStyle() As Border3DStyle
            Get
                Return Me.m_BorderStyle
            End Get
            Set(ByVal Value As Border3DStyle)
                Me.m_BorderStyle = Value
            End Set
        End Property
        Public Property CellBackColor() As Color
            Get
                Return Me.m_CellBackColor
            End Get
            Set(ByVal Value As Color)
                ' Disposes the old brush only if this class owns it, then always creates a fresh
                ' SolidBrush and takes ownership, even when the color has not changed.
                Me.m_CellBackColor = Value
                If Me.m_CellBackBrush IsNot Nothing Then
                    If Me.mbOwnBackBrush Then
                        Me.m_CellBackBrush.Dispose()
                    End If
                    Me.m_CellBackBrush = Nothing
                End If
                Me.m_CellBackBrush = New SolidBrush(Me.m_CellBackColor)
                Me.mbOwnBackBrush = True
            End Set
        End Property
        Public Property CellAltBackColor() As Color
            Get
                Return Me.m_CellAltBackColor
            End Get
            Set(ByVal Value As Color)
                ' Same ownership handling as CellBackColor, for the brush used on odd rows.
                Me.m_CellAltBackColor = Value
                If Me.m_CellAltBackBrush IsNot Nothing Then
                    If Me.mbOwnAltBackBrush Then
                        Me.m_CellAltBackBrush.Dispose()
                    End If
                    Me.m_CellAltBackBrush = Nothing
                End If
                Me.m_CellAltBackBrush = New SolidBrush(Me.m_CellAltBackColor)
                Me.mbOwnAltBackBrush = True
            End Set
        End Property

        ''' <summary>
        ''' Also ends the edit, so hiding without CommitEdit discards the typed text.
        ''' </summary>
        Public Sub Hide() Implements ITGridEditControl.Hide
            Me.mbInEdit = False
            Me.m_Textbox.Hide()
        End Sub

        ''' <summary>
        ''' BringToFront keeps the box above the grid's own painting, and Focus sends the typed keys
        ''' to it.
        ''' </summary>
        Private Sub Show()
            Me.m_Textbox.Show()
            Me.m_Textbox.BringToFront()
            Me.m_Textbox.Focus()
        End Sub

        Public Sub SetBounds(ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer) Implements ITGridEditControl.SetBounds
            Me.m_Textbox.SetBounds(x, y, width, height)
        End Sub


#End Region

#Region " Methods for the Cell Edit Control "

        Public ReadOnly Property IsEditing() As Boolean Implements ITGridEditControl.IsEditing
            Get
                Return Me.mbInEdit
            End Get
        End Property
        Public ReadOnly Property IsVisible() As Boolean Implements ITGridEditControl.IsVisible
            Get
                If Me.m_Textbox Is Nothing Then Return False
                Return Me.m_Textbox.Visible
            End Get
        End Property
        Public ReadOnly Property ShowFocusRect() As Boolean Implements ITGridEditControl.ShowFocusRect
            Get
                Return True
            End Get
        End Property
        Public Sub EnterCell(ByVal col As TGridColumn, ByVal rowIndex As Integer) Implements ITGridEditControl.EnterCell
            ' do nothing
        End Sub
        ''' <summary>
        ''' Paints only when DrawBorder is on and BorderWidth &gt; 0. The cell rect grows by the
        ''' width on every side, e.g. (10,20,100,18) with width 2 becomes (8,18,104,22). It is
        ''' filled with the alternate brush on odd rows (row 3) or the normal brush on even rows
        ''' (row 4), and the 3D border is drawn on top.
        ''' </summary>
        Public Sub DrawCell(ByVal g As Graphics, ByVal rect As Rectangle, ByVal col As TGridColumn, ByVal rowIndex As Integer) Implements ITGridEditControl.DrawCell
            If (Me.mbDrawBorder And Me.miBorderWidth > 0) Then
                rect.X -= Me.miBorderWidth
                rect.Y -= Me.miBorderWidth
                rect.Width += (2 * Me.miBorderWidth)
                rect.Height += (2 * Me.miBorderWidth)

                ' Erase background
                Dim br As Brush
                If (rowIndex Mod 2) = 1 Then
                    br = Me.m_CellAltBackBrush
                Else
                    br = Me.m_CellBackBrush
                End If
                g.FillRectangle(br, rect)
                ControlPaint.DrawBorder3D(g, rect, Me.m_BorderStyle)
            End If

        End Sub
        ''' <summary>
        ''' Returns False without showing anything if an edit is already open or the trigger is
        ''' ignored. Nothing starts with the grid text fully selected. Space does the same, Delete
        ''' starts empty, and Back loads the grid text minus its last character. Any other data goes
        ''' through NStr: a leading control character rejects the edit, and an empty result falls
        ''' back to the selected grid text. Otherwise the typed text replaces the cell, with the
        ''' caret after it.
        ''' </summary>
        Public Overridable Function StartEdit(ByVal col As TGridColumn, ByVal rowIndex As Integer, ByVal bounds As Rectangle, ByVal data As Object) As Boolean Implements ITGridEditControl.StartEdit
            Dim kea As KeyEventArgs
            Dim keepGridText = True
            Dim selectAll = False
            Dim cellText As String = Nothing

            If (Me.mbInEdit) Then
                Return False
            End If

            If (data Is Nothing) Then
                selectAll = True
            ElseIf (TypeOf data Is KeyEventArgs) Then
                kea = CType(data, KeyEventArgs)
                Select Case kea.KeyCode
                    Case Keys.Space
                        ' Start fresh.
                        selectAll = True
                    Case Keys.Delete
                        ' Delete grid cell content.
                        keepGridText = False
                    Case Keys.Back
                        ' get text, remove last character
                        cellText = Me.m_Grid.GetCellText(col, rowIndex)
                        ' Removes a character only when the text is longer than one, e.g. "abc"
                        ' becomes "ab" but "a" stays "a".
                        If (Len(cellText) > 1) Then
                            cellText = cellText.Remove(Len(cellText) - 1, 1)
                        End If
                    Case Else
                        ' eat keys that we don't care about.
                        Return False
                End Select
            Else
                cellText = NStr(data)
                ' check for nonprintable character
                If Len(cellText) <> 0 Then
                    If (Char.IsControl(cellText, 0)) Then
                        ' eat keys that we don't care about.
                        Return False
                    End If
                Else
                    selectAll = True
                End If
            End If

            ' Reached with empty text on Delete (keepGridText False, so the box starts empty) and
            ' on the Nothing/Space/empty-data paths, which load the current grid text.
            If (Len(cellText) = 0) Then
                If keepGridText Then
                    cellText = Me.m_Grid.GetCellText(col, rowIndex)
                End If
            End If
            Me.m_Textbox.Text = cellText
            Me.m_Textbox.CharacterCasing = col.InputTextCharacterCasing

            ' Zero or a negative column limit means no column limit, and 32767 is used instead.
            If (col.InputTextMaxLength > 0) Then
                Me.m_Textbox.MaxLength = col.InputTextMaxLength
            Else
                Me.m_Textbox.MaxLength = 32767
            End If

            If selectAll Then
                Me.m_Textbox.SelectAll()
            Else
                ' Leaves the caret after the loaded text with nothing selected, so typing
                ' continues from the end.
                Me.m_Textbox.SelectionStart = 1 + Len(cellText)
                Me.m_Textbox.SelectionLength = 0
            End If
            ' The order matters: the box is positioned before it is shown, and mbInEdit is set
            ' last, so only a fully started edit counts.
            Me.SetBounds(bounds.X, bounds.Y, bounds.Width, bounds.Height)
            Me.Show()
            Me.mbInEdit = True
            Return True
        End Function
        ''' <summary>
        ''' Hides and ends the edit whatever SetCellText returns, so a rejected value still closes
        ''' the editor. The caller sees the rejection only through the returned False.
        ''' </summary>
        Public Function CommitEdit(ByVal col As TGridColumn, ByVal rowIndex As Integer) As Boolean Implements ITGridEditControl.CommitEdit
            If (Not Me.mbInEdit) Then
                Return False
            End If

            Dim bDone = Me.Grid.SetCellText(col, rowIndex, Me.m_Textbox.Text)
            Me.mbInEdit = False
            Me.Hide()
            Return bDone
        End Function
        ''' <summary>
        ''' Discards the textbox contents. The grid cell is left unchanged.
        ''' </summary>
        Public Sub AbortEdit(ByVal col As TGridColumn, ByVal rowIndex As Integer) Implements ITGridEditControl.AbortEdit
            Me.mbInEdit = False
            Me.Hide()
        End Sub

#End Region

#Region " Event Handling for the Cell Edit Control "

        Protected Overridable Sub OnTextChanged(ByVal e As EventArgs)
            RaiseEvent TextChanged(Me, e)
        End Sub
        ''' <summary>
        ''' Return is marked handled, which lets PreProcessMessage swallow it, and the grid's
        ''' CommitCurrentEdit is asked to commit. Tab, Escape, Page Up/Down and the Up/Down arrows
        ''' go to the grid's ProcessControlKey. All other keys are left to normal text editing.
        ''' </summary>
        Private Sub m_Textbox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Return
                    e.Handled = True
                    Me.m_Grid.CommitCurrentEdit()

                Case Keys.Tab, Keys.Escape, Keys.Prior, Keys.Next, Keys.Up, Keys.Down
                    Me.m_Grid.ProcessControlKey(sender, e)
            End Select
        End Sub
        Private Sub m_Textbox_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs)
            Me.OnTextChanged(e)
        End Sub

#End Region

    End Class

End Namespace
