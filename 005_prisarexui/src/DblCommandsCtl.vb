' Builds a themed command bar that lines up its action controls in one row inside m_cnt, each
' centred vertically. Ordinary controls pack from the left, and controls registered as
' right-aligned pack from the right. The constructor creates an accept button and a cancel button
' through the same factory, and HandleClick turns their clicks into DblAcceptClicked and
' DblCancelClicked. Subclasses change the default texts and visibility by overriding the
' DblDefault* properties. The ShouldSerialize* methods compare against those defaults, so only
' differences are serialized. Layout reruns when m_cnt gains or loses children or resizes, when an
' action control resizes or changes visibility, and on OnLayout.
Imports System.ComponentModel

<System.ComponentModel.ToolboxItem(true)> _
Partial Public Class DblCommandsCtl
    Inherits DblPanel

    ''' <summary>
    ''' Both events are raised by HandleClick with this control as sender and the button's
    ''' EventArgs.
    ''' </summary>
    Public Event DblAcceptClicked(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DblCancelClicked(ByVal sender As Object, ByVal e As EventArgs)

    Protected WithEvents btAccept As Button
    Protected WithEvents btCancel As Button

    ''' <summary>
    ''' Holds the controls laid out from the right edge. A control is removed from it when it leaves
    ''' m_cnt.
    ''' </summary>
    Private m_falign As New List(Of Control)

    Public Sub New()
        Me.InitializeComponent()

        ' Takes the theme style registered under "/Commands".
        Me.Style = DblTheme.Current.GetStyle("/Commands")

        ' Padding sets the inset at both ends of the row. LayoutControls reuses Margin.Left and
        ' Margin.Right as the gap between neighbouring controls.
        Me.Margin = New Padding(6, 0, 6, 0)
        Me.Padding = New Padding(6, 0, 6, 0)

        AddHandler m_cnt.ControlAdded, AddressOf HandleControlAdded
        AddHandler m_cnt.ControlRemoved, AddressOf HandleControlRemoved
        AddHandler m_cnt.SizeChanged, AddressOf HandlePropertyChanged
        ' Accept is added before Cancel, so among left-aligned controls it sits leftmost. The
        ' overridable defaults are read here, before a derived constructor body runs, so overrides
        ' must not depend on derived fields.
        Me.btAccept = DblAddNewActionButton(DblDefaultAcceptText, AddressOf Me.HandleClick)
        Me.btAccept.Visible = DblDefaultAcceptVisible
        Me.btCancel = DblAddNewActionButton(DblDefaultCancelText, AddressOf Me.HandleClick)
        Me.btCancel.Visible = DblDefaultCancelVisible
    End Sub


    Protected Overridable ReadOnly Property DblDefaultAcceptText() As String
        Get
            Return My.Resources.cmdOk
        End Get
    End Property

    Protected Overridable ReadOnly Property DblDefaultAcceptVisible() As Boolean
        Get
            Return True
        End Get
    End Property

    Protected Overridable ReadOnly Property DblDefaultCancelText() As String
        Get
            Return My.Resources.cmdCancel
        End Get
    End Property

    Protected Overridable ReadOnly Property DblDefaultCancelVisible() As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides ReadOnly Property DefaultSize() As Drawing.Size
        Get
            Return New Size(200, 40)
        End Get
    End Property

    ''' <summary>
    ''' Overridden only to hide BackColor from the property grid and keep it out of designer
    ''' serialization.
    ''' </summary>
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property BackColor() As Drawing.Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Drawing.Color)
            MyBase.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Lets code in this assembly reach the accept button while hiding it from the designer.
    ''' </summary>
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Friend ReadOnly Property DblAcceptButton() As Button
        Get
            Return Me.btAccept
        End Get
    End Property

    <Category("Prisarex")> _
    Public Property DblAcceptButtonText() As String
        Get
            Return Me.btAccept.Text
        End Get
        Set(ByVal value As String)
            Me.btAccept.Text = value
        End Set
    End Property

    Friend Function ShouldSerializeDblAcceptButtonText() As Boolean
        ' The comparison is ordinal, so text that differs from the default only in case is still
        ' serialized.
        Return 0 <> String.CompareOrdinal(Me.DblAcceptButtonText, Me.DblDefaultAcceptText)
    End Function

    <Category("Prisarex")> _
    Public Property DblAcceptButtonVisible() As Boolean
        Get
            Return Me.btAccept.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btAccept.Visible = value
        End Set
    End Property

    Friend Function ShouldSerializeDblAcceptButtonVisible() As Boolean
        Return Me.btAccept.Visible <> Me.DblDefaultAcceptVisible
    End Function

    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Friend ReadOnly Property DblCancelButton() As Button
        Get
            Return Me.btCancel
        End Get
    End Property

    <Category("Prisarex")> _
    Public Property DblCancelButtonText() As String
        Get
            Return Me.btCancel.Text
        End Get
        Set(ByVal value As String)
            Me.btCancel.Text = value
        End Set
    End Property

    Friend Function ShouldSerializeDblCancelButtonText() As Boolean
        Return 0 <> String.CompareOrdinal(Me.DblCancelButtonText, Me.DblDefaultCancelText)
    End Function

    <Category("Prisarex")> _
    Public Property DblCancelButtonVisible() As Boolean
        Get
            Return Me.btCancel.Visible
        End Get
        Set(ByVal value As Boolean)
            Me.btCancel.Visible = value
        End Set
    End Property

    Friend Function ShouldSerializeDblCancelButtonVisible() As Boolean
        Return Me.btCancel.Visible <> Me.DblDefaultCancelVisible
    End Function


    Private Sub HandleControlAdded(ByVal sender As Object, ByVal e As ControlEventArgs)
        Me.LayoutControls()
    End Sub

    Private Sub HandleControlRemoved(ByVal sender As Object, ByVal e As ControlEventArgs)
        m_falign.Remove(e.Control)
        Me.LayoutControls()
    End Sub

    Protected Overrides Sub OnLayout(ByVal e As System.Windows.Forms.LayoutEventArgs)
        Me.LayoutControls()
        MyBase.OnLayout(e)
    End Sub

    ''' <summary>
    ''' Children are not rescaled by auto-scaling. Their sizes come from AutoSize and MinimumSize.
    ''' </summary>
    Protected Overrides ReadOnly Property ScaleChildren() As Boolean
        Get
            ' Dont apply scaling 
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only positions are set, never sizes. Controls are visited in m_cnt's collection order and
    ''' hidden ones take no space. Example: with padding and gaps of 6, a 200x40 m_cnt and a 75x23
    ''' left-aligned button, the button goes to (6, 8) and x1 becomes 87. A 75-wide right-aligned
    ''' button goes to x = 194-75 = 119, and x2 becomes 113.
    ''' </summary>
    Protected Overridable Sub LayoutControls()
        Dim c As Control

        Dim x1 As Integer = Me.Padding.Left
        Dim i1 As Integer = Me.Margin.Left
        Dim x2 As Integer = m_cnt.Width - Me.Padding.Right
        Dim i2 As Integer = Me.Margin.Right

        Dim y As Integer
        For Each c In m_cnt.Controls
            If c.Visible Then
                y = (m_cnt.Height - c.Height) \ 2
                If m_falign.Contains(c) Then
                    x2 -= c.Width
                    c.SetBounds(x2, y, 0, 0, BoundsSpecified.Location)
                    ' Anchoring keeps each control pinned to its side if m_cnt resizes before the
                    ' next layout pass.
                    c.Anchor = AnchorStyles.Top Or AnchorStyles.Right
                    x2 -= i2
                Else
                    c.SetBounds(x1, y, 0, 0, BoundsSpecified.Location)
                    c.Anchor = AnchorStyles.Top Or AnchorStyles.Left
                    x1 += c.Width + i1
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' The control is registered as right-aligned before layout runs. SizeChanged and
    ''' VisibleChanged trigger a re-layout, so AutoSize text changes and the Visible setters take
    ''' effect immediately.
    ''' </summary>
    Public Sub DblAddActionControl(ByVal c As Control, ByVal alignRight As Boolean)
        Me.DblAddControl(c)
        If alignRight Then
            m_falign.Add(c)
        End If
        AddHandler c.SizeChanged, AddressOf Me.HandlePropertyChanged
        AddHandler c.VisibleChanged, AddressOf Me.HandlePropertyChanged
        Me.LayoutControls()
    End Sub


    ''' <summary>
    ''' Adds the control to the left-aligned group.
    ''' </summary>
    Public Sub DblAddActionControl(ByVal c As Control)
        Me.DblAddActionControl(c, false)
    End Sub

    ' ****************************************
    ' *** Button factory
    ' ****************************************

    Public Function DblAddNewActionButton(ByVal text As String, ByVal clickHandler As EventHandler, ByVal alignRight As Boolean, ByVal minSize As Size) As Button
        ' AutoSize with MinimumSize lets the button grow to fit its text but never shrink below
        ' minSize.
        Dim bt As New Button
        bt.MinimumSize = minSize
        bt.Text = text
        bt.AutoSize = True
        ' A null handler is allowed and leaves the button with no Click subscriber.
        If clickHandler IsNot Nothing Then
            AddHandler bt.Click, clickHandler
        End If
        Me.DblAddActionControl(bt, alignRight)
        Return bt
    End Function

    Public Function DblAddNewActionButton(ByVal text As String, ByVal clickHandler As EventHandler, ByVal alignRight As Boolean) As Button
        ' Uses the theme's standard minimum button size.
        Return Me.DblAddNewActionButton(text, clickHandler, alignRight, DblTheme.CmdButtonMinButtonSize)
    End Function

    Public Function DblAddNewActionButton(ByVal text As String, ByVal clickHandler As EventHandler) As Button
        Return Me.DblAddNewActionButton(text, clickHandler, False, DblTheme.CmdButtonMinButtonSize)
    End Function

    Private Sub HandlePropertyChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.LayoutControls()
    End Sub

    ''' <summary>
    ''' Compares sender by reference, so only the two built-in buttons raise events. Other buttons
    ''' wired to this handler raise nothing.
    ''' </summary>
    Private Sub HandleClick(ByVal sender As Object, ByVal e As EventArgs)
        If (sender Is btAccept) Then
            RaiseEvent DblAcceptClicked(Me, e)
        ElseIf (sender Is btCancel) Then
            RaiseEvent DblCancelClicked(Me, e)
        End If
    End Sub

End Class
