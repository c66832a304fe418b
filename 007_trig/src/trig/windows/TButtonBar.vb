' Hosts a horizontal row of push buttons inside a user control, each described by a
' designer-visible Button component that owns a real WinForms button. A ButtonList keeps the
' components in order. Adding a component to the list puts its inner button into the bar's
' Controls, and removing or disposing it takes the inner button out again. Changes of visibility,
' width, alignment or membership call LayoutButtons, which places visible buttons from the left or
' from the right edge and can resize the bar. A click on an inner button travels back through the
' list to the bar and is raised as ButtonClick with the clicked component.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Drawing2D

Namespace trig.windows
    ''' <summary>
    ''' Description résumée de TButtonBar.
    ''' </summary>
    Public Class TButtonBar
        Inherits UserControl

#Region "CLASS Button"
        ''' <summary>
        ''' Component wrapper that the designer can list and serialize. Its state lives partly in
        ''' its own fields (name, text, visible, align) and partly in the wrapped button (enabled,
        ''' width, dialog result).
        ''' </summary>
        <DesignTimeVisible(True)> _
        Public Class Button
            Inherits System.ComponentModel.Component
            ''' <summary>
            ''' The real control shown on the bar; it is created in the constructor and disposed
            ''' with this component.
            ''' </summary>
            Protected m_Button As System.Windows.Forms.Button
            ''' <summary>
            ''' Owning list, or Nothing while detached; its ParentMenu is the bar the inner button
            ''' is placed on.
            ''' </summary>
            Private m_List As ButtonList
            ''' <summary>
            ''' Explicit name; when it is empty, Name falls back to the site name.
            ''' </summary>
            Private m_Name As String
            Private m_Text As String = String.Empty
            Private m_Visible As Boolean = True
            Private m_Align As ButtonAlign = ButtonAlign.Default

            Public Sub New()
                MyBase.New()

                m_Button = New System.Windows.Forms.Button()
                ' Text is still empty here, so the caption stays empty until Text, Name or Site is
                ' set.
                m_Button.Text = Text
                m_Button.Width = DefaultButtonWidth
                m_Button.Height = DefaultButtonHeight
                ' Only the top is fixed here; LayoutButtons assigns the left position.
                m_Button.Top = TopMargin
                m_Button.DialogResult = DialogResult.None
                AddHandler m_Button.Click, AddressOf Me.HandleClickEvent

            End Sub
            ''' <summary>
            ''' Disposing first detaches the component. SetList with remove True makes the list drop
            ''' it, which re-enters SetList with remove False and takes the inner button off the
            ''' bar. Only after that is the inner button disposed.
            ''' </summary>
            Private Sub Button_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
                SetList(Nothing, True)
                m_Button.Dispose()
            End Sub
            ''' <summary>
            ''' Moves this button to list l, or detaches it when l is Nothing, keeping the inner
            ''' button's parent in step with the list. remove is True when the old list must still
            ''' drop this item, as on Add to another list or on dispose. The list's own removal code
            ''' passes False because it removes the item itself.
            ''' </summary>
            Friend Sub SetList(ByVal l As ButtonList, ByVal remove As Boolean)
                ' Same list again, for example a second Add of the same item: there is nothing to
                ' move, and the inner button is not added to the bar twice.
                If (m_List Is l) Then
                    Exit Sub
                End If

                If (remove) Then
                    If (Not m_List Is Nothing) Then
                        m_List.Remove(Me)
                    End If
                End If

                m_List = l

                If m_List Is Nothing Then
                    If Not m_Button.Parent Is Nothing Then
                        m_Button.Parent.Controls.Remove(m_Button)
                    End If
                Else
                    ' A control has only one parent, so adding the inner button here also takes it
                    ' out of another bar's Controls.
                    m_List.ParentMenu.Controls.Add(m_Button)
                End If
            End Sub
            Public Overrides Property Site() As System.ComponentModel.ISite
                Get
                    Return MyBase.Site
                End Get
                Set(ByVal Value As System.ComponentModel.ISite)
                    ' Once the designer sites the component, its site name is available, so the
                    ' default caption is refreshed.
                    MyBase.Site = Value
                    SetButtonText()
                End Set
            End Property

            ''' <summary>
            ''' Nothing while the button is not in a list.
            ''' </summary>
            Protected ReadOnly Property ParentButtonBar() As TButtonBar
                Get
                    If m_List Is Nothing Then Return Nothing
                    Return m_List.ParentMenu
                End Get
            End Property

            ''' <summary>
            ''' Lays out the owning bar again; a detached button has nothing to place.
            ''' </summary>
            Private Sub Layout()
                If m_List Is Nothing Then Exit Sub
                m_List.ParentMenu.LayoutButtons()
            End Sub
            ' buttons click implementation
            Private Sub HandleClickEvent(ByVal sender As System.Object, ByVal e As System.EventArgs)
                ' Clicks on a detached button are ignored; otherwise the bar raises ButtonClick
                ' for this component.
                If (Not m_List Is Nothing) Then
                    m_List.ParentMenu.NotifyButtonClickEvent(Me)
                End If
            End Sub
            '
            Friend ReadOnly Property Inner() As System.Windows.Forms.Button
                Get
                    Return m_Button
                End Get
            End Property

            ''' <summary>
            ''' Returns the explicit name when one is set, else the designer site's name, else an
            ''' empty string. Len of Nothing is 0, so an unset name falls through.
            ''' </summary>
            <Browsable(False)> _
            Public Overloads Property Name() As String
                Get
                    If Len(m_Name) Then Return m_Name
                    Dim si As ISite = Me.Site
                    If Not si Is Nothing Then
                        Return si.Name
                    End If
                    Return String.Empty
                End Get
                Set(ByVal Value As String)
                    m_Name = Value
                    SetButtonText()
                End Set
            End Property

            ''' <summary>
            ''' Only the explicitly assigned name, without the site fallback.
            ''' </summary>
            <Browsable(False)> _
            Protected ReadOnly Property UDName() As String
                Get
                    Return m_Name
                End Get
            End Property
            <DefaultValue(GetType(ButtonAlign), "Default")> _
            Public Property [Align]() As ButtonAlign
                Get
                    Return m_Align
                End Get
                Set(ByVal Value As ButtonAlign)
                    ' Setting the same alignment skips the layout.
                    If m_Align = Value Then Exit Property
                    m_Align = Value
                    Layout()
                End Set
            End Property
            <DefaultValue("")> _
            Public Property Text() As String
                Get
                    Return m_Text
                End Get
                Set(ByVal Value As String)
                    m_Text = Value
                    SetButtonText()
                    Layout()
                End Set
            End Property
            <DefaultValue(True)> _
            Public Property Visible() As Boolean
                Get
                    Return m_Visible
                End Get
                Set(ByVal Value As Boolean)
                    ' LayoutButtons skips hidden buttons, so the remaining ones close up when the
                    ' layout runs.
                    m_Visible = Value
                    m_Button.Visible = Value
                    Layout()
                End Set
            End Property
            <DefaultValue(True)> _
            Public Property Enabled() As Boolean
                Get
                    Return m_Button.Enabled
                End Get
                Set(ByVal Value As Boolean)
                    m_Button.Enabled = Value
                End Set
            End Property
            ''' <summary>
            ''' Reads and writes the inner button's width, which LayoutButtons uses to space the
            ''' buttons.
            ''' </summary>
            <DefaultValue(DefaultButtonWidth)> _
            Public Property Width() As Integer
                Get
                    Return m_Button.Width
                End Get
                Set(ByVal Value As Integer)
                    m_Button.Width = Value
                    Layout()
                End Set
            End Property
            ''' <summary>
            ''' Passed to the inner button; with a value other than None, clicking it on a modal
            ''' form sets that form's DialogResult.
            ''' </summary>
            <DefaultValue(GetType(DialogResult), "None")> _
            Public Property DialogResult() As DialogResult
                Get
                    Return m_Button.DialogResult
                End Get
                Set(ByVal Value As DialogResult)
                    m_Button.DialogResult = Value
                End Set
            End Property

            '
            ' Utilities
            '

            Public Sub SetAcceptButton(ByVal f As Form)
                f.AcceptButton = m_Button
            End Sub
            ''' <summary>
            ''' True when the form uses this component's inner button as its accept button; a
            ''' Nothing form gives False.
            ''' </summary>
            Public Function IsAcceptButton(ByVal f As Form) As Boolean
                If f Is Nothing Then Return False
                Return f.AcceptButton Is m_Button
            End Function
            Public Sub SetCancelButton(ByVal f As Form)
                f.CancelButton = m_Button
            End Sub
            Public Function IsCancelButton(ByVal f As Form) As Boolean
                If f Is Nothing Then Return False
                Return f.CancelButton Is m_Button
            End Function

            ' Name is specified, text is not
            Protected Sub SetButtonText()
                ' A non-empty Text wins; otherwise the caption comes from the name. Example: Name
                ' btnOk with empty Text shows {btnOk}.
                If Len(m_Text) Then
                    m_Button.Text = m_Text
                Else
                    SetButtonDefaultText()
                End If
            End Sub
            ''' <summary>
            ''' Overridable so a derived button can supply its own caption when no Text is set.
            ''' </summary>
            Protected Overridable Sub SetButtonDefaultText()
                m_Button.Text = "{" & Name & "}"
            End Sub
            Public Sub ShowContextMenu(ByVal cxm As Contextmenu)
                ' Opens the menu at the current mouse position, converted from screen coordinates
                ' to the button's client coordinates.
                cxm.Show(m_Button, m_Button.PointToClient(Control.MousePosition))
            End Sub

        End Class
#End Region

#Region "CLASS ButtonList"
        ''' <summary>
        ''' Ordered list of the bar's buttons, backed by an ArrayList. The typed members do the
        ''' work, and the IList members are explicit wrappers that cast to Button, so a value that
        ''' is not a Button raises an invalid cast. Every change attaches or detaches the affected
        ''' buttons and lays out the bar again.
        ''' </summary>
        Public Class ButtonList
            Implements IList
            Private m_Menu As TButtonBar
            Private m_List As New ArrayList()
            Public Sub New(ByVal m As TButtonBar)
                MyBase.New()
                m_Menu = m
            End Sub
            ''' <summary>
            ''' Hook called before any item is stored; it is empty here, and a derived list can
            ''' throw from it to refuse an item.
            ''' </summary>
            Protected Overridable Sub CheckNewItem(ByVal i As Button)
            End Sub
            Public Default Overloads Property Item(ByVal index As Integer) As Button
                Get
                    Return DirectCast(m_List.Item(index), Button)
                End Get
                Set(ByVal Value As Button)
                    ' Replacing an item detaches the old button only if it no longer appears
                    ' elsewhere in the list. It then attaches the new one, which also pulls the
                    ' new one out of any other list.
                    CheckNewItem(Value)
                    Dim old As Button = DirectCast(m_List.Item(index), Button)
                    m_List.Item(index) = Value
                    If (Not old Is Nothing) AndAlso (Not m_List.Contains(old)) Then
                        old.SetList(Nothing, False)
                    End If
                    Value.SetList(Me, True)
                    Layout()
                End Set
            End Property
            ''' <summary>
            ''' Returns the index of the new item. Adding a button this list already holds stores a
            ''' second reference, while SetList leaves the button attached only once.
            ''' </summary>
            Public Overloads Function Add(ByVal Value As Button) As Integer
                CheckNewItem(Value)
                Add = m_list.Add(Value)
                Value.SetList(Me, True)
                Layout()
            End Function
            Public Overloads Sub Insert(ByVal index As Integer, ByVal Value As Button)
                CheckNewItem(Value)
                m_List.Insert(index, Value)
                Value.SetList(Me, True)
                Layout()
            End Sub
            ''' <summary>
            ''' A button not in the list is ignored; otherwise only its first occurrence is removed.
            ''' </summary>
            Public Sub Remove(ByVal Value As Button)
                Dim index As Integer = m_list.IndexOf(Value)
                If index < 0 Then Exit Sub
                RemoveAt(index)
            End Sub
            Public Sub RemoveAt(ByVal index As Integer)
                Dim bt As Button = Item(index)
                ' Detaches before removing, with remove False, so SetList does not call back into
                ' Remove for the same item.
                bt.SetList(Nothing, False)
                m_List.RemoveAt(index)
                Layout()
            End Sub
            Public Overloads ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
                Get
                    Return m_List.Count
                End Get
            End Property
            ''' <summary>
            ''' Detaches every button, then empties the list and lays out once.
            ''' </summary>
            Public Sub Clear() Implements System.Collections.IList.Clear
                Dim bt As Button
                For Each bt In m_List
                    bt.SetList(Nothing, False)
                Next
                m_List.Clear()
                Layout()
            End Sub
            Private Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
                m_List.CopyTo(array, index)
            End Sub
            Private ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
                Get
                    Return m_List.IsSynchronized
                End Get
            End Property
            Private ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
                Get
                    Return m_List.SyncRoot
                End Get
            End Property
            Private Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
                Return m_List.GetEnumerator()
            End Function
            Private Overloads Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
                Return Add(DirectCast(value, Button))
            End Function
            Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
                Return m_List.Contains(value)
            End Function
            Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
                Return m_list.IndexOf(value)
            End Function
            Private Overloads Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
                Insert(index, DirectCast(value, Button))
            End Sub
            Private ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
                Get
                    Return m_List.IsFixedSize
                End Get
            End Property
            Private ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
                Get
                    Return m_List.IsReadOnly
                End Get
            End Property
            Private Property IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
                Get
                    Return Me(index)
                End Get
                Set(ByVal Value As Object)
                    Me(index) = DirectCast(value, Button)
                End Set
            End Property
            Private Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
                Remove(DirectCast(value, Button))
                Layout()
            End Sub
            Private Sub IList_RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
                RemoveAt(index)
                Layout()
            End Sub
            Friend ReadOnly Property ParentMenu() As TButtonBar
                Get
                    Return m_Menu
                End Get
            End Property
            Private Sub Layout()
                m_Menu.LayoutButtons()
            End Sub

        End Class
#End Region

#Region "Class ButtonClickEventArgs"
        ''' <summary>
        ''' Default follows the bar's TRightAlign; Left and Right fix the side regardless of that
        ''' setting.
        ''' </summary>
        Public Enum ButtonAlign
            [Default] = 0
            Left = 1
            Right = 2
        End Enum


        ''' <summary>
        ''' Event data carrying the component whose inner button was clicked.
        ''' </summary>
        Public Class ButtonClickEventArgs
            Inherits System.EventArgs
            Protected m_bt As Button
            ''' <summary>
            ''' Friend, so only this assembly creates instances; the parameterless constructor
            ''' leaves ButtonClicked as Nothing for derived types.
            ''' </summary>
            Friend Sub New(ByVal bt As Button)
                MyBase.New()
                m_bt = bt
            End Sub
            Protected Sub New()
            End Sub
            Public ReadOnly Property ButtonClicked() As Button
                Get
                    Return m_bt
                End Get
            End Property
        End Class
#End Region

#Region "Class TButtonBar"
        ''' <summary>
        ''' Constants, so they can also serve as DefaultValue attribute arguments.
        ''' </summary>
        Private Const DefaultButtonWidth As Integer = 96
        Private Const DefaultButtonHeight As Integer = 24

        Private Const TopMargin As Integer = 8
        Private Const BottomMargin As Integer = 8
        Private Const HorizontalMargin As Integer = 8

        ''' <summary>
        ''' Created in InitControl; LayoutButtons does nothing while it is still Nothing.
        ''' </summary>
        Private m_List As ButtonList
        Private m_RightAlign As Boolean = False
        Private m_Autosize As Boolean = False

        ' ctor
        Public Sub New()
            MyBase.New()

            InitializeComponent()
            InitControl()
        End Sub
        ''' <summary>
        ''' Creates the button list through the overridable factory and falls back to a plain list
        ''' if the factory returns Nothing.
        ''' </summary>
        Protected Overridable Sub InitControl()
            m_List = CreateButtonList()
            If m_List Is Nothing Then m_List = New ButtonList(Me)
            ' 40 equals TopMargin 8 plus DefaultButtonHeight 24 plus BottomMargin 8.
            Height = 40
            LayoutButtons()
        End Sub
        Private Sub TButtonsBar_Disposed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
            Dim i As Integer
            ' Walks backwards because each Dispose removes the button from this list through its
            ' Disposed handler, which shifts the later indexes.
            For i = m_List.Count - 1 To 0 Step -1
                m_List(i).Dispose()
            Next
        End Sub
        ''' <summary>
        ''' Override to supply a derived ButtonList, for instance one whose CheckNewItem refuses
        ''' some buttons.
        ''' </summary>
        Protected Overridable Function CreateButtonList() As ButtonList
            Return New ButtonList(Me)
        End Function
        Public Overrides Property Site() As ISite
            Get
                Return MyBase.Site
            End Get
            Set(ByVal Value As ISite)
                MyBase.Site = Value
                ' ResizeRedraw is on only in design mode, either this control's own or a parent's,
                ' so the design-time grid from OnPaint is redrawn whole on resize. Without a site
                ' it is off.
                ResizeRedraw = ((Not Value Is Nothing) AndAlso (Value.DesignMode OrElse TControl.IsParentInDesignMode(Me, True)))
            End Set
        End Property
        '---------------------------
        ' events
        '---------------------------
        Public Event ButtonClick(ByVal sender As Object, ByVal e As ButtonClickEventArgs)
        ''' <summary>
        ''' Overridable so a derived bar can react to a click before raising ButtonClick, or instead
        ''' of raising it.
        ''' </summary>
        Protected Overridable Sub OnButtonClick(ByVal e As ButtonClickEventArgs)
            RaiseEvent ButtonClick(Me, e)
        End Sub

        '---------------------------
        ' protected properties
        '---------------------------
        Private Sub NotifyButtonClickEvent(ByVal bt As Button)
            ' Called from a Button's click handler; wraps the clicked component in the event data.
            OnButtonClick(New ButtonClickEventArgs(bt))
        End Sub
        ' buttons list
        <Editor(GetType(System.ComponentModel.Design.CollectionEditor), GetType(System.Drawing.Design.UITypeEditor)), _
         DesignerSerializationVisibility(DesignerSerializationVisibility.Content), Category("TRIG")> _
        Public Overridable ReadOnly Property TButtons() As ButtonList
            Get
                Return m_List
            End Get
        End Property

        ' align all to right => default is to left algining
        <Category("TRIG"), DefaultValue(False)> _
        Public Property TRightAlign() As Boolean
            Get
                Return m_RightAlign
            End Get
            Set(ByVal Value As Boolean)
                ' Default-aligned buttons change side, so the layout is redone at once.
                m_RightAlign = Value
                LayoutButtons()
            End Set
        End Property

        ' Setup Autosize property
        <DefaultValue(False), Category("TRIG")> _
        Public Property TAutoSize() As Boolean
            Get
                Return m_Autosize
            End Get
            Set(ByVal Value As Boolean)
                m_Autosize = Value
                Dim sc As DockStyle = Dock
                ' When auto size is switched off on a docked bar, setting Dock to None and back
                ' makes the parent redo the docking. This gives back the docked size that auto
                ' size had changed.
                If (Not m_Autosize) AndAlso (sc <> DockStyle.None) Then
                    Dock = DockStyle.None
                    Dock = sc
                End If
                LayoutButtons()
            End Set
        End Property

        '----------------------------------------
        ' Layout
        '----------------------------------------
        Private Sub LayoutButtons()
            ' Guards against calls made before InitControl has created the list.
            If m_List Is Nothing Then Exit Sub

            ' rsp is the x of the next left-side button, w2 is the left edge of the last
            ' right-side button placed, lsp is the total width used on the right, and en flags the
            ' sides in use: 1 for left, 2 for right.
            Dim lsp As Integer
            Dim rsp As Integer
            Dim w2 As Integer
            Dim en As Integer
            Dim bt As Button
            Dim b As Boolean

            lsp = 0
            w2 = Width
            rsp = HorizontalMargin
            en = 0
            For Each bt In m_List
                If bt.Visible Then
                    ' A button goes left when it is aligned Left, or when it is Default while the
                    ' bar is not right-aligned; every other visible button goes right.
                    b = (bt.Align = ButtonAlign.Left OrElse (Not m_RightAlign AndAlso bt.Align = ButtonAlign.Default))
                    If b Then
                        en = en Or 1
                        ' Only the location is set, so the size stays the inner button's own. Left
                        ' buttons keep the left anchor, so resizing the bar does not move them.
                        bt.Inner.SetBounds(rsp, TopMargin, 0, 0, BoundsSpecified.Location)
                        bt.Inner.Anchor = (AnchorStyles.Left Or AnchorStyles.Top)
                        rsp += (bt.Width + HorizontalMargin)
                    Else
                        en = en Or 2
                        ' Right buttons are stacked leftward from the current width, so the first
                        ' one in the list ends up rightmost. Example: Width 300 and two 96-wide
                        ' buttons give x 196 and 92, each with an 8-pixel gap to its right.
                        w2 -= (bt.Width + HorizontalMargin)
                        bt.Inner.SetBounds(w2, TopMargin, 0, 0, BoundsSpecified.Location)
                        bt.Inner.Anchor = (AnchorStyles.Right Or AnchorStyles.Top)
                        lsp += (bt.Width + HorizontalMargin)
                    End If
                End If
            Next

            ' auto size
            If m_Autosize Then
                ' Auto size applies only when all visible buttons are on one side; with both sides
                ' in use, or no visible button, the width is kept. Example: two 96-wide left
                ' buttons give rsp 8+104+104 = 216, and the same two on the right give lsp 208
                ' plus 8 = 216. Right buttons are anchored right, so shrinking from 300 to 216
                ' moves them to 112 and 8.
                If (en = 1 OrElse en = 2) Then
                    If en = 2 Then
                        lsp += HorizontalMargin
                        Width = lsp
                    Else
                        Width = rsp
                    End If
                End If
            End If

        End Sub
        Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
            ' Only layouts of the bar itself place the buttons again, not layouts raised for its
            ' child controls.
            If levent.AffectedControl Is Me Then LayoutButtons()
            MyBase.OnLayout(levent)
        End Sub
        '----------------------------------------
        ' Paint
        '----------------------------------------
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            ' The hatched background and frame are drawn only at design time, so an empty bar
            ' stays visible in the designer; at run time only the base painting runs.
            If DesignMode OrElse TControl.IsParentInDesignMode(Me, True) Then
                e.Graphics.Clear(BackColor)

                Dim r As Rectangle = ClientRectangle
                ' DrawRectangle covers Width+1 by Height+1 pixels, so the rectangle is reduced by
                ' one to keep its right and bottom edges inside the client area.
                r.Width -= 1
                r.Height -= 1
                Dim hb As New HatchBrush(HatchStyle.DottedGrid, ForeColor, BackColor)
                e.Graphics.FillRectangle(hb, r)
                hb.Dispose()
                e.Graphics.DrawRectangle(SystemPens.WindowFrame, r)
            End If
            MyBase.OnPaint(e)
        End Sub
#End Region

    End Class
End Namespace
