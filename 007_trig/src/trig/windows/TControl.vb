' Wraps a single inner Windows Forms control with an optional label and an optional command
' button, and gives it a typed value, read-only modes and required-field validation. TLayout
' splits the display rectangle among the label, the button and the inner control. It uses the
' label layout and margin read from the TControlProperties object, and it reruns whenever the
' label text, label size, field name, button style or inner control changes. Values enter through
' SetValue, which stores them and raises TValueChanged; user changes also travel up to every
' TPanel, TUserControl or TForm ancestor. Shared helpers walk control trees to find, size,
' validate, center or run clipboard commands on controls.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Drawing

Namespace trig.windows
Public Class TControl

    ''' <summary>
    ''' One tracer is shared by all instances; SetValue builds and writes its message only while
    ''' this tracer is enabled.
    ''' </summary>
    Friend Shared Trace As New TTrace("sysatro.windows.TControl")

    Public Sub New()
        Me.InitializeComponent()
    End Sub

#Region "Méthodes statiques sur les collections de controles"

    ''' <summary>
    ''' Starts at the parent, never at ctl itself, and returns True at the first ancestor whose site
    ''' reports design mode. With allAncestors False only the immediate parent is checked, and
    ''' reaching a control with no parent gives False.
    ''' </summary>
    Public Shared Function IsParentInDesignMode(ByVal ctl As Control, ByVal allAncestors As Boolean) As Boolean
        If ctl Is Nothing Then Return False
        Dim p As Control = ctl
        Do
            p = p.Parent
            If p Is Nothing Then Return False
            Dim site As ISite = p.Site
            If site IsNot Nothing Then
                If site.DesignMode Then Return True
            End If
            If Not allAncestors Then Return False
        Loop
    End Function

    ''' <summary>
    ''' Depth-first walk that stops at a match: a matching control is added but its children are not
    ''' searched, while a non-matching one is searched recursively. For an interface type, any
    ''' control implementing it matches; otherwise the exact type or any subclass matches.
    ''' </summary>
    Private Shared Sub FindControlsOfType(ByVal container As Control, _
        ByVal t As Type, _
        ByVal list As System.Collections.ArrayList)
        'cette méthode est récursive
        For Each ctl As Control In container.Controls
            Dim ctlt As Type = ctl.GetType
            If t.IsInterface AndAlso t.IsInstanceOfType(ctl) Then
                'interface implémentée par le controle
                list.Add(ctl)
            ElseIf t.Equals(ctlt) OrElse ctlt.IsSubclassOf(t) Then
                'type strict (ou dérivé)
                list.Add(ctl)
            Else
                FindControlsOfType(ctl, t, list)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns a new list, empty when nothing matches, in the order the recursive walk meets the
    ''' controls.
    ''' </summary>
    Public Shared Function FindControlsOfType( _
        ByVal container As Control, _
        ByVal t As Type _
        ) As System.Collections.ArrayList

        Dim list As New System.Collections.ArrayList
        FindControlsOfType(container, t, list)
        Return list

    End Function

    ''' <summary>
    ''' Returns the furthest right and bottom edge among direct children only. It starts from 0,0,
    ''' so an empty container yields Size.Empty and children at negative coordinates cannot shrink
    ''' it. For children ending at (120,40) and (80,90) the result is 120x90.
    ''' </summary>
    Public Shared Function GetControlMaximumSize( _
        ByVal container As Control _
        ) As Size

        Dim maxsize As Size
        For Each ctl As Control In container.Controls
            If ctl.Right > maxsize.Width Then maxsize.Width = ctl.Right
            If ctl.Bottom > maxsize.Height Then maxsize.Height = ctl.Bottom
        Next
        Return maxsize
    End Function

    ''' <summary>
    ''' Takes the largest display rectangle extents over all pages, then adds twice the TabControl's
    ''' border, the gap between its outer size and its display rectangle. Example: pages reaching
    ''' 300 wide in a TabControl 320 wide with a 312-wide display rectangle give 300 + 2*8 = 316.
    ''' </summary>
    Public Shared Function GetTabControlMaximumSize(ByVal tbc As TabControl) As Size
        Dim maxsize As Size
        For Each tbp As TabPage In tbc.TabPages
            Dim d As New Size(tbp.DisplayRectangle.Right, tbp.DisplayRectangle.Bottom)
            If d.Width > maxsize.Width Then maxsize.Width = d.Width
            If d.Height > maxsize.Height Then maxsize.Height = d.Height
        Next
        'ajouter espace entre onglets (left,top/right, bottom)
        maxsize.Width += 2 * (tbc.Width - tbc.DisplayRectangle.Width)
        maxsize.Height += 2 * (tbc.Height - tbc.DisplayRectangle.Height)
        Return maxsize
    End Function

    ''' <summary>
    ''' Validates each TControl child with global validation on and records failures in err. The
    ''' walk descends only into non-TControl children, so TControls nested inside another TControl
    ''' are not visited.
    ''' </summary>
    Private Shared Sub TValidateControlsInternal( _
        ByVal container As Control, _
        ByVal err As TControlValidationError)
        Dim bValid As Boolean = True
        For Each ctl As Control In container.Controls
            'est ce un TControl? (on ne peut pas valider un Winforms.Control)
            If TypeOf ctl Is TControl Then
                Dim tctl As TControl = DirectCast(ctl, TControl)
                If Not tctl.TValidate(True) Then
                    err.AddControl(tctl)
                End If
            Else
                'récursivité : valider les controls contenus dans ce control
                TValidateControlsInternal(ctl, err)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when every control passed, so callers test for Nothing rather than for an
    ''' empty error list.
    ''' </summary>
    Public Shared Function TValidateControls( _
        ByVal container As Control _
        ) As TControlValidationError
        Dim err As New TControlValidationError
        TValidateControlsInternal(container, err)
        If err.Controls.Count = 0 Then Return Nothing
        Return err
    End Function

    ''' <summary>
    ''' The three clipboard helpers act only on a TextBox or RichTextBox and do nothing for any
    ''' other control or for Nothing.
    ''' </summary>
    Public Shared Sub TRunEditCommand_Copy(ByVal c As Control)
        If c Is Nothing Then Return
        If TypeOf c Is TextBox Then
            Dim tb As TextBox = DirectCast(c, TextBox)
            tb.Copy()
        ElseIf TypeOf c Is RichTextBox Then
            Dim rtb As RichTextBox = DirectCast(c, RichTextBox)
            rtb.Copy()
        End If
    End Sub
    Public Shared Sub TRunEditCommand_Cut(ByVal c As Control)
        If c Is Nothing Then Return
        If TypeOf c Is TextBox Then
            Dim tb As TextBox = DirectCast(c, TextBox)
            tb.Cut()
        ElseIf TypeOf c Is RichTextBox Then
            Dim rtb As RichTextBox = DirectCast(c, RichTextBox)
            rtb.Cut()
        End If
    End Sub
    Public Shared Sub TRunEditCommand_Paste(ByVal c As Control)
        If c Is Nothing Then Return
        If TypeOf c Is TextBox Then
            Dim tb As TextBox = DirectCast(c, TextBox)
            tb.Paste()
        ElseIf TypeOf c Is RichTextBox Then
            Dim rtb As RichTextBox = DirectCast(c, RichTextBox)
            rtb.Paste()
        End If
    End Sub

    ''' <summary>
    ''' Requires c to have a parent. Integer division centers c within the parent's client area: a
    ''' 100x50 control in a 400x300 client area lands at 150,125, and a control larger than the area
    ''' gets a negative position.
    ''' </summary>
    Public Shared Sub CenterToParent(ByVal c As Control)
        Dim rc As Rectangle = c.Parent.ClientRectangle
        Dim sz As Size = c.Size
        Dim pt As New Point
        pt.X = (rc.Width - sz.Width) \ 2
        pt.Y = (rc.Height - sz.Height) \ 2
        c.Location = pt
    End Sub

#End Region

    'ButtonEnabled situe la valeur par défaut de la propriété TButtonEnabled
    Public Enum ButtonEnabled
        [Default] = 0
        Yes = 1
        No = 2
    End Enum
    'Différents styles de boutons d'action permettant associés au contrôle
    Public Enum ButtonStyle
        ''' <summary>
        ''' TButtonStyle creates a standard Button for Ellipsis and a TIconButton for Icon; None
        ''' removes the button.
        ''' </summary>
        None = 0
        Ellipsis = 1
        Icon = 99
    End Enum

#Region "Méthodes et propriétés Win Ctrls"

    ''' <summary>
    ''' Layout defaults in pixels: the label zone width, the gap between label and control, the
    ''' button size and the gap between button and control.
    ''' </summary>
    Public Const DefaultLabelSize As Integer = 96
    Public Const DefaultLabelMargin As Integer = 8
    Public Const DefaultButtonWidth As Integer = 16
    Public Const DefaultButtonHeight As Integer = 16
    Public Const DefaultButtonMargin As Integer = 8

    'controle contenu dans le UserControl TControl
    'par exemple un TextBox, un DateTimePicker
    'ou toute composition de TControl
    Private m_Control As System.Windows.Forms.Control

    'est assigné par les controles dérivés de TControl en appelant
    'SetInnerControl
    Protected Sub SetInnerControl(ByVal c As Control)
        ' Stores the inner control and lays it out at once; passing Nothing clears the reference
        ' without a relayout, leaving label and button where they are.
        m_Control = c
        If Not (c Is Nothing) Then
            TLayout()
        End If
    End Sub

    Public Overridable Sub TSetStyle(ByVal labelFont As Font, ByVal controlFont As Font, _
        ByVal controlBackColor As Color, ByVal controlForeColor As Color)
        ' A font of Nothing falls back to this control's own Font. A color whose ARGB equals
        ' Color.Transparent means the inner control's color is left unchanged, and the label's
        ' colors are never touched here.
        If Not m_Label Is Nothing Then
            If labelFont Is Nothing Then
                m_Label.Font = Me.Font
            Else
                m_Label.Font = labelFont
            End If
        End If
        If Not m_Control Is Nothing Then
            If controlFont Is Nothing Then
                m_Control.Font = Me.Font
            Else
                m_Control.Font = controlFont
            End If
            If controlBackColor.ToArgb <> Color.Transparent.ToArgb Then
                m_Control.BackColor = controlBackColor
            End If
            If controlForeColor.ToArgb <> Color.Transparent.ToArgb Then
                m_Control.ForeColor = controlForeColor
            End If
        End If
    End Sub

#End Region

#Region "Propriétés TReadOnly/TReadOnlyControl/TReadOnlyValue"
    'mécanisme de lecture/écriture utilisateur
    'obéit à la spec ADO par ailleurs...
    Public Event TAccessModeChanged(ByVal sender As Object, ByVal e As System.EventArgs)

    Protected Overridable Sub OnTAccessModeChanged(ByVal e As System.EventArgs)
        ' Button enablement is refreshed before the event is raised, so handlers already see the
        ' button in its new state.
        Me.SetButtonAccessMode()
        RaiseEvent TAccessModeChanged(Me, e)
    End Sub

    <Category("SYSATRO")> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public Property TReadOnly() As Boolean
        Get
            ' Any mode other than ReadWrite counts as read-only, so this is True for both
            ' ReadOnlyValue and ReadOnlyControl; the setter can only produce ReadOnlyValue or
            ' ReadWrite.
            Return (m_Properties.CurrentAccessMode <> TControlAccessMode.ReadWrite)
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_Properties.LocalAccessMode = TControlAccessMode.ReadOnlyValue
            Else
                m_Properties.LocalAccessMode = TControlAccessMode.ReadWrite
            End If
        End Set
    End Property

    <Category("SYSATRO")> _
    Public ReadOnly Property TReadOnlyValue() As Boolean
        Get
            ' Unlike TReadOnly, this is True only for ReadOnlyValue mode, not for ReadOnlyControl.
            Return (m_Properties.CurrentAccessMode = TControlAccessMode.ReadOnlyValue)
        End Get
    End Property
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Category("SYSATRO")> _
    Public Property TReadOnlyControl() As Boolean
        Get
            ' Reads the same way as TReadOnly; only the setter differs, by writing ReadOnlyControl
            ' as the local mode.
            Return (m_Properties.CurrentAccessMode <> TControlAccessMode.ReadWrite)
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_Properties.LocalAccessMode = TControlAccessMode.ReadOnlyControl
            Else
                m_Properties.LocalAccessMode = TControlAccessMode.ReadWrite
            End If
        End Set
    End Property
#End Region

#Region "Membres et propriétés associés aux libellés"
    'identifiant du champ - lien data
    Private m_FieldName As String = String.Empty
    'libellé optionnel du contrôle
    Private m_Label As System.Windows.Forms.Label
    'texte information associé au contrôle
    Private m_Description As String = String.Empty

    Private m_LabelText As String = String.Empty
    Private m_LabelSize As Integer = DefaultLabelSize
    Private m_LabelbackColor As Color
    Private m_errdispname As String = String.Empty

    <System.ComponentModel.DefaultValue("")> _
    <Category("SYSATRO")> _
    <Description("Libellé affiché dans les messages d'erreur en validation standard de formulaire")> _
    Public Property TErrorMessageDisplayName() As String
        Get
            Return m_errdispname
        End Get
        Set(ByVal Value As String)
            m_errdispname = Value
        End Set
    End Property

    <System.ComponentModel.DefaultValue("")> _
    <Category("SYSATRO")> _
    <Description("Identifiant du champ - utilisé pour les liaisons aux données")> _
    Public Property TDataFieldName() As String
        Get
            Return m_FieldName
        End Get
        Set(ByVal Value As String)
            m_FieldName = Value
            ' Relayout so that in design mode an empty label picks up the bracketed field name
            ' placeholder.
            Me.TLayout()
        End Set
    End Property

    <Category("SYSATRO")> _
    <System.ComponentModel.DefaultValue("")> _
    <Description("Texte du libellé")> _
    Public Property TLabelText() As String
        Get
            Return m_LabelText
        End Get
        Set(ByVal Value As String)
            m_LabelText = Value
            Me.TLayout()
        End Set
    End Property

    <Category("SYSATRO")> _
    <Description("Taille de la zone réservée au libellé")> _
    <System.ComponentModel.DefaultValue(TControl.DefaultLabelSize)> _
    Public Property TLabelSize() As Integer
        Get
            Return m_LabelSize
        End Get
        Set(ByVal Value As Integer)
            m_LabelSize = Value
            Me.TLayout()
        End Set
    End Property

    'la propriété BackColor du contrôle interne...
    <Category("SYSATRO")> _
    Public Property TLabelBackColor() As System.Drawing.Color
        Get
            Return m_LabelbackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            ' Kept even while no label exists, so TLayout can apply it when it later creates the
            ' label.
            m_LabelbackColor = Value
            If Not m_Label Is Nothing Then
                m_Label.BackColor = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Designer convention: the color is written to generated code only when it has been set to a
    ''' non-empty color.
    ''' </summary>
    Friend Function ShouldSerializeTLabelBackColor() As Boolean
        Return Not m_LabelbackColor.IsEmpty
    End Function

#End Region

#Region "Shared PropertySet"

    ''' <summary>
    ''' Built with this control as owner; TLayout and the read-only properties read their current
    ''' values from it.
    ''' </summary>
    Private m_Properties As New TControlProperties(Me)
    ''' <summary>
    ''' Content visibility makes the designer serialize the object's own properties instead of
    ''' replacing the object.
    ''' </summary>
    <Category("SYSATRO")> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property TProperties() As TControlProperties
        Get
            Return m_Properties
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Only "AccessMode" is handled, and it raises TAccessModeChanged with Nothing as the event
    ''' arguments; any other property name is ignored.
    ''' </summary>
    Friend Sub NotifyPropertyChange(ByVal propertyName As String)
        'push de la valeur d'une propriété vers le contrôle
        Select Case propertyName
            Case "AccessMode"
                Me.OnTAccessModeChanged(Nothing)
            Case Else
        End Select
    End Sub

#Region "Protocole de création/positionnement des contrôles"

    'positionnement du contrôle et de ses boutons associés
    Public Sub TLayout()
        'calcule les coordonnées respectives du contrôle, du label et du bouton
        Dim r As Rectangle = Me.DisplayRectangle
        ' r starts as the label's rectangle and realr as the inner control's. Both begin as the
        ' whole display rectangle, and each case below carves the label zone out of realr.
        Dim labellayout As TControlLabelLayout = m_Properties.CurrentLabelLayout
        Dim labelsize As Integer
        ' Without an inner control the label gets the full width, less the button and its gap when
        ' a button exists.
        If Not (m_Control Is Nothing) Then
            labelsize = Me.TLabelSize
        Else
            labelsize = r.Width
            'attention si m_Control est nothing -> on ajoute pas labelsize!!!
            If m_ButtonStyle <> ButtonStyle.None AndAlso Not (m_Button Is Nothing) Then
                labelsize -= m_Button.Width + DefaultButtonMargin
            End If
        End If

        ' A margin of -1 means unset and falls back to 8. A hidden layout or a zero label size
        ' zeroes both values, so no space is reserved.
        Dim labelmargin As Integer = m_Properties.CurrentLabelMargin
        If labelmargin = -1 Then labelmargin = DefaultLabelMargin
        If labellayout = TControlLabelLayout.Hidden _
            Or labelsize = 0 Then labelsize = 0 : labelmargin = 0

        Dim realr As Rectangle = r

        Select Case labellayout
            Case TControlLabelLayout.Hidden
                'aucun libellé
                'et maximum d'espace pour le contrôle
                r.Width = 0
                r.Height = 0
            ' Worked case: a 300x20 display rectangle with label size 96 and margin 8 puts the
            ' label at 0,0 with size 88x20, and the control at x 96 with width 204.
            Case TControlLabelLayout.Default, TControlLabelLayout.Left
                'libellé sur la gauche, le contrôle prend le reste
                realr.X += labelsize
                realr.Width -= labelsize
                'ajuste le rectangle du libellé
                r.Width = labelsize - labelmargin
            ' With the same numbers the label sits at x 204 with width 88, and the control keeps x
            ' 0 with width 204, so the margin falls on the label's right side.
            Case TControlLabelLayout.Right
                'libellé sur la droite, le controle prend le reste
                r.X = r.Width - labelsize
                r.Width = labelsize - labelmargin
                realr.Width -= labelsize
            Case TControlLabelLayout.Top
                'libellé apparait en haut, et le contrôle prend le reste
                realr.Y += labelsize
                realr.Height -= labelsize
                r.Height = labelsize - labelmargin
            ' The label ends flush with the bottom edge, and the margin lies above it, between
            ' control and label.
            Case TControlLabelLayout.Bottom
                'libellé positionné en bas et le controle prend le reste
                r.Y = r.Height - labelsize + labelmargin
                r.Height = labelsize - labelmargin
                realr.Height -= labelsize
        End Select

        'positionnement du bouton associé
        If Me.m_ButtonStyle <> ButtonStyle.None Then
            'ajuste la position du bouton
            If Not (Me.m_Button Is Nothing) Then
                ' The button is centered vertically in the control's zone and clamped to the top;
                ' for a 20-high zone and a 16-high button, the top is 2.
                Dim buttontop As Integer = realr.Y + (realr.Height - m_Button.Height) \ 2
                If buttontop < 0 Then buttontop = 0
                m_Button.Top = buttontop
                ' With the label on the right, the button goes to the far left and the control
                ' shifts right past it. Otherwise the button sits at the right end of the
                ' control's zone: continuing the Left example, it lands at x 284 and the control
                ' narrows to 180.
                If labellayout = TControlLabelLayout.Right Then
                    m_Button.Left = 0
                    m_Button.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top

                    'retirer realr....
                    realr.X += m_Button.Width + DefaultButtonMargin
                    realr.Width -= m_Button.Width + DefaultButtonMargin
                Else
                    m_Button.Left = realr.X + realr.Width - m_Button.Width
                    m_Button.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right

                    'retirer realr....
                    realr.Width -= m_Button.Width + DefaultButtonMargin
                End If
            End If
        End If

        'positionnement du controle lui-même
        If Not m_Control Is Nothing Then
            ' Anchoring on all four sides lets the inner control stretch with this control, while
            ' the label and button keep the anchors set for their side.
            m_Control.SetBounds(realr.X, realr.Y, realr.Width, realr.Height)
            m_Control.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom _
                Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        End If

        'positionnement du label
        If labelsize > 0 AndAlso labellayout <> TControlLabelLayout.Hidden Then
            ' The label is created lazily and added to Controls once; the stored label back color
            ' is applied here only at creation, since later changes go through TLabelBackColor.
            If m_Label Is Nothing Then
                m_Label = New Label
                Me.Controls.Add(m_Label)
                If Not m_LabelbackColor.IsEmpty Then
                    m_Label.BackColor = m_LabelbackColor
                End If
            End If

            m_Label.SetBounds(r.X, r.Y, r.Width, r.Height)
            Dim la As TControlLabelAlignment = m_Properties.CurrentLabelAlignment
            If la = TControlLabelAlignment.Default Then
                la = TControlLabelAlignment.MiddleLeft
            End If
            ' The cast is by numeric value, so alignment values map straight onto ContentAlignment
            ' members; Default becomes MiddleLeft.
            m_Label.TextAlign = CType(la, System.Drawing.ContentAlignment)

            Dim s As String = m_LabelText
            ' In the designer an empty label text shows the field name in brackets, e.g.
            ' "[Amount]", while at run time the label stays empty.
            If Len(s) = 0 AndAlso Me.DesignMode Then
                s = Me.TDataFieldName
                If Len(s) <> 0 Then s = "[" & s & "]"
            End If
            m_Label.Text = s

            Select Case labellayout
                Case TControlLabelLayout.Default, TControlLabelLayout.Left
                    m_Label.Anchor = System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom
                Case TControlLabelLayout.Right
                    m_Label.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right Or System.Windows.Forms.AnchorStyles.Bottom
                Case TControlLabelLayout.Top
                    m_Label.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right Or System.Windows.Forms.AnchorStyles.Left
                Case TControlLabelLayout.Bottom
                    m_Label.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right Or System.Windows.Forms.AnchorStyles.Left
                Case TControlLabelLayout.Hidden

            End Select
        Else
            'supprimer la prop label s'il en existe une...
            If Not m_Label Is Nothing Then
                Me.Controls.Remove(m_Label)
                m_Label.Dispose()
                m_Label = Nothing
            End If
        End If
    End Sub
#End Region

#Region "Bouton de commande associé"

    Public Event TButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)

    ''' <summary>
    ''' WithEvents makes the Click handler below follow whichever button is assigned, including
    ''' after it is replaced or set to Nothing.
    ''' </summary>
    Private WithEvents m_Button As System.Windows.Forms.Control

    Private m_ButtonStyle As ButtonStyle = ButtonStyle.None
    Private m_ButtonIconResName As String
    Private m_ButtonEnabled As ButtonEnabled = ButtonEnabled.Default

    <System.ComponentModel.DefaultValue(GetType(ButtonEnabled), "Default")> _
    <Category("SYSATRO")> _
    Public Property TButtonEnabled() As ButtonEnabled
        Get
            Return m_ButtonEnabled
        End Get
        Set(ByVal Value As ButtonEnabled)
            m_ButtonEnabled = Value
            ' Reapplies enablement right away, because the button's Enabled state is computed
            ' rather than stored.
            Me.SetButtonAccessMode()
        End Set
    End Property

    <Category("SYSATRO")> _
    <System.ComponentModel.DefaultValue(GetType(ButtonStyle), "None")> _
    <Description("Afficher un bouton d'extension?")> _
    Public Property TButtonStyle() As ButtonStyle
        Get
            Return m_ButtonStyle
        End Get
        Set(ByVal Value As ButtonStyle)
            m_ButtonStyle = Value
            ' Choosing None removes and disposes the button and then relayouts. Any other style
            ' builds a button only if none exists, so an existing button is kept as is.
            If m_ButtonStyle = ButtonStyle.None Then
                If Not (m_Button Is Nothing) Then
                    Me.Controls.Remove(m_Button)
                    m_Button.Dispose()
                    m_Button = Nothing
                    Me.TLayout()
                End If
            Else
                If m_Button Is Nothing Then
                    ' The icon name and access mode are applied to the new TIconButton right after
                    ' creation.
                    If m_ButtonStyle = ButtonStyle.Icon Then
                        m_Button = New TIconButton
                        Me.SetButtonIcon()
                        Me.SetButtonAccessMode()
                    Else
                        m_Button = New System.Windows.Forms.Button
                    End If
                    m_Button.Size = New Size(DefaultButtonWidth, DefaultButtonHeight)
                    If m_ButtonStyle = ButtonStyle.Ellipsis Then
                        m_Button.Text = "…"
                    End If
                    ' The button is added to Controls before TLayout runs, so the layout can
                    ' position it.
                    Me.Controls.Add(m_Button)
                    Me.TLayout()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Applies the stored resource name only when the button is a TIconButton; for other buttons
    ''' the name is just kept.
    ''' </summary>
    Private Sub SetButtonIcon()
        If m_Button Is Nothing Then Return
        If Not (TypeOf m_Button Is TIconButton) Then Return
        Dim tbtn As TIconButton = DirectCast(m_Button, TIconButton)
        tbtn.IconResourceName = Me.m_ButtonIconResName
    End Sub
    Private Sub SetButtonAccessMode()
        If m_Button Is Nothing Then Return
        Dim bEnabled As Boolean
        ' Default follows the control: the button is enabled only when no read-only mode is set
        ' and the control itself is Enabled. Yes and No force the state regardless of both.
        If m_ButtonEnabled = ButtonEnabled.Default Then
            bEnabled = (Me.TReadOnly = False AndAlso Me.Enabled = True)
        Else
            bEnabled = m_ButtonEnabled = ButtonEnabled.Yes
        End If
        m_Button.Enabled = bEnabled
    End Sub
    <Category("SYSATRO")> _
    <Browsable(True)> _
    <DefaultValue("")> _
    Public Property TButtonIconResourceName() As String
        Get
            Return m_ButtonIconResName
        End Get
        Set(ByVal Value As String)
            m_ButtonIconResName = Value
            Me.SetButtonIcon()
        End Set
    End Property

    Protected Overridable Sub OnTButtonClick(ByVal e As EventArgs)
        RaiseEvent TButtonClick(Me, e)
    End Sub

    Private Sub m_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles m_Button.Click
        ' Forwards the inner button's clicks as this control's TButtonClick, with this control as
        ' the sender.
        Me.OnTButtonClick(e)
    End Sub

#End Region

    Public Event TValueChanged(ByVal sender As Object, ByVal e As TValueChangedEventArgs)
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    <Browsable(False)> _
    Public ReadOnly Property TParentContainer() As ITControlContainer
        Get
            ' Walks parents upward from this control's parent and returns the nearest one
            ' implementing ITControlContainer; when none is found, Exit Property returns Nothing.
            Dim p As Control = Me
            Do
                p = p.Parent
                If p Is Nothing Then Exit Property
                If TypeOf p Is ITControlContainer Then
                    Return DirectCast(p, ITControlContainer)
                End If
            Loop
        End Get
    End Property

#Region "Changement des propriétés standard"

    ''' <summary>
    ''' Shadows the inherited TextChanged event; the override raises only this event and does not
    ''' call the base method.
    ''' </summary>
    Public Event TextChanged(ByVal sender As Object, ByVal e As EventArgs)
    Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
        RaiseEvent TextChanged(Me, e)
    End Sub

#End Region

#Region "Membres et propriétés associés à la valeur SYSATRO du controle"
    Private m_Value As Object
    Protected Sub SetValue(ByVal value As Object, ByVal user As Boolean)
        ' Stores the value and raises the change. user tells whether the change came from the
        ' user, which decides container notification in OnTValueChanged. A Nothing value is traced
        ' as "(null)", e.g. "txtName.SetValue: value=[(null)], user".
        If Trace.Enabled Then
            Dim s As String
            s = Me.Name & ".SetValue: value=["
            If value Is Nothing Then
                s &= "(null)"
            Else
                s &= value.ToString
            End If
            s &= "]"
            If user Then
                s &= ", user"
            End If
            Trace.WriteLine(s)
        End If
        m_Value = value
        Dim e As New TValueChangedEventArgs(user)
        OnTValueChanged(e)
    End Sub
    Protected Sub NotifyControlValueChangeToContainers(ByVal e As TValueChangedEventArgs)
        ' Starts with this control itself and climbs to the top, notifying every TPanel,
        ' TUserControl or TForm met on the way, not only the nearest one.
        Dim cont As Control = Me
        Do
            If TypeOf cont Is TPanel Then
                DirectCast(cont, TPanel).NotifyControlValueChange(Me, e)
            ElseIf TypeOf cont Is TUserControl Then
                DirectCast(cont, TUserControl).NotifyControlValueChange(Me, e)
            ElseIf TypeOf cont Is TForm Then
                DirectCast(cont, TForm).NotifyControlValueChange(Me, e)
            End If
            cont = cont.Parent
        Loop Until cont Is Nothing
    End Sub
    Protected Overridable Sub OnTValueChanged(ByVal e As TValueChangedEventArgs)
        ' Only user changes reach containers; programmatic sets through TValue pass user False and
        ' raise TValueChanged alone.
        If e.UserChange Then
            Me.NotifyControlValueChangeToContainers(e)
        End If
        RaiseEvent TValueChanged(Me, e)
    End Sub

    <Category("SYSATRO")> _
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Property TValue() As Object
        Get
            Return Me.m_Value
        End Get
        Set(ByVal Value As Object)
            ' A change made through this property is always recorded as non-user.
            SetValue(Value, False)
        End Set
    End Property
    <Category("SYSATRO")> _
    <Browsable(False)> _
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overridable ReadOnly Property TValueIsNull() As Boolean
        Get
            ' Nothing, DBNull and an empty string count as null. Any other value reaches the end
            ' of the getter without a Return and so yields False.
            Dim v As Object = TValue
            If v Is Nothing Or v Is DBNull.Value Then Return True
            If TypeOf v Is String Then
                If Len(v) = 0 Then Return True
            End If
        End Get
    End Property

    <Category("SYSATRO")> _
    <Browsable(False)> _
    Public Overridable ReadOnly Property TDateValue() As Date
        Get
            ' These typed views convert TValue through NDate, NInteger, NDec and NStr, so an
            ' override of TValue changes what they return as well.
            Return NDate(Me.TValue)
        End Get
    End Property

    <Category("SYSATRO")> _
    <Browsable(False)> _
    Public Overridable ReadOnly Property TIntegerValue() As Integer
        Get
            Return NInteger(Me.TValue)
        End Get
    End Property

    <Category("SYSATRO")> _
    <Browsable(False)> _
    Public Overridable ReadOnly Property TDecimalValue() As Decimal
        Get
            Return NDec(Me.TValue)
        End Get
    End Property

    <Category("SYSATRO")> _
    <Browsable(False)> _
    Public Overridable ReadOnly Property TStringValue() As String
        Get
            Return NStr(Me.TValue)
        End Get

    End Property

#End Region

    ''' <summary>
    ''' Does nothing here; overriding classes may use the context for their own initialization.
    ''' </summary>
    Public Overridable Sub TInitControl(ByVal context As TWindowsContext)

    End Sub

    Public Overridable Function TValidate(ByVal bGlobalValidation As Boolean) As Boolean
        ' Read-only controls and non-global validation always pass. Otherwise TNull True lets an
        ' empty value pass and TNull False requires a value, so TNull False with TValue "" returns
        ' False.
        If Me.TReadOnly Or bGlobalValidation = False Then Return True
        Return m_Null Or Not TValueIsNull
    End Function

#Region "Propriétés DataBinding"
    Public Event TNullChanged(ByVal sender As Object, ByVal e As EventArgs)

    Protected Overridable Sub OnTNullChanged(ByVal e As EventArgs)
        RaiseEvent TNullChanged(Me, e)
    End Sub

    ''' <summary>
    ''' True by default, so controls accept empty values unless TNull is set to False.
    ''' </summary>
    Private m_Null As Boolean = True
    <Category("SYSATRO")> _
    <Description("Indique si le champ est obligatoire")> _
    <DefaultValue(True)> _
    Public Property TNull() As Boolean
        Get
            Return Me.m_Null
        End Get
        Set(ByVal Value As Boolean)
            ' Equal values return early, so TNullChanged fires only on an actual change.
            If Me.m_Null = Value Then Return
            Me.m_Null = Value
            Me.OnTNullChanged(EventArgs.Empty)
        End Set
    End Property

    Private m_Format As String = String.Empty
    <Category("SYSATRO")> _
    <Description("Format appliqué à la valeur")> _
    <DefaultValue("")> _
    Public Property TFormatString() As String
        Get
            Return Me.m_Format
        End Get
        Set(ByVal Value As String)
            Me.m_Format = Value
        End Set
    End Property

    <Category("SYSATRO")> _
    <Description("Description du contenu du contrôle")> _
    <DefaultValue("")> _
    Public Property TDescription() As String
        Get
            Return Me.m_Description
        End Get
        Set(ByVal Value As String)
            Me.m_Description = Value
        End Set
    End Property
#End Region

End Class
End Namespace
