' Binds a checkbox to a value held by the TControl base. User clicks and code assignments both go
' through CheckStateChanged into UpdateValue, which stores either a configured true or false code
' string or a Boolean. TValue maps stored values back to the check state, and a flag set around
' programmatic changes tells SetValue whether the user made the change. A second class builds
' 16x16 images of a checkbox in checked, unchecked and mixed states, each for normal, hot and
' pressed. It uses visual styles when the application renders with them and classic drawing
' otherwise.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.VisualStyles

Namespace trig.windows
    Public Class TCheckbox
        Inherits TControl
        ''' <summary>
        ''' True only while Checked is being set from code, so the resulting CheckStateChanged is
        ''' reported as a change the user did not make.
        ''' </summary>
        Private m_CheckStateChanging As Boolean = False
        '------------------------------------------------------------------------
        ' ctor
        '------------------------------------------------------------------------
        Public Sub New()
            MyBase.New()
            InitializeComponent()
            InitInstance()
        End Sub
        '------------------------------------------------------------------------
        ' init instance
        '------------------------------------------------------------------------
        Private Sub InitInstance()
            ' Hands the designer-created chkb to the base through SetInnerControl.
            SetInnerControl(chkb)
        End Sub
        '------------------------------------------------------------------------
        ' newstyle implementation
        '------------------------------------------------------------------------
        Public Overrides Sub TSetStyle(ByVal labelFont As Font, ByVal controlFont As Font, ByVal controlBackColor As Color, ByVal controlForeColor As Color)
            ' Keeps the label font but passes no control font and transparent colors, whatever the
            ' caller supplies for the control.
            MyBase.TSetStyle(labelFont, Nothing, Color.Transparent, Color.Transparent)
        End Sub

        <DefaultValue(False)> _
        Public Overloads Property Checked() As Boolean
            Get
                Return chkb.Checked
            End Get
            Set(ByVal newvalue As Boolean)
                ' If the value equals the current state, CheckBox raises no CheckStateChanged and
                ' nothing is stored.
                m_CheckStateChanging = True
                chkb.Checked = newvalue
                m_CheckStateChanging = False
            End Set
        End Property
        Protected Overrides Sub OnTAccessModeChanged(ByVal e As EventArgs)
            MyBase.OnTAccessModeChanged(e)
            ' A read-only control keeps AutoCheck off, so clicks do not toggle the box.
            chkb.AutoCheck = Not TReadOnly
        End Sub
        ''' <summary>
        ''' Stores the code for the current state when one is set, else a Boolean. Example: with
        ''' true code O, checking calls SetValue("O", userChange); with no false code, unchecking
        ''' calls SetValue(False, userChange).
        ''' </summary>
        Private Sub UpdateValue(ByVal userChange As Boolean)
            If Checked Then
                If Len(m_TrueCode) Then
                    SetValue(m_TrueCode, userChange)
                Else
                    SetValue(True, userChange)
                End If
            Else
                If Len(m_FalseCode) Then
                    SetValue(m_FalseCode, userChange)
                Else
                    SetValue(False, userChange)
                End If
            End If

        End Sub
        Public Overrides Property TValue() As Object
            Get
                Return MyBase.TValue
            End Get
            Set(ByVal Value As Object)
                ' Nothing and DBNull both clear the box.
                If Value Is Nothing OrElse Value Is DBNull.Value Then
                    Me.Checked = False
                    Exit Property
                End If
                If TypeOf Value Is String Then
                    Dim s As String = CStr(Value)
                    ' A string checks the box only when it matches the true code, ignoring case;
                    ' any other string, the false code included, unchecks it. With no true code
                    ' set, every string unchecks it.
                    Me.Checked = (String.Compare(s, m_TrueCode, True) = 0)
                Else
                    ' Other values go through CBool, so 1 checks the box and 0 unchecks it; a
                    ' value CBool cannot convert raises an exception.
                    Me.Checked = CBool(Value)
                End If
            End Set
        End Property
        ''' <summary>
        ''' Every check state is valid, so validation always passes.
        ''' </summary>
        Public Overrides Function TValidate(ByVal bGlobalValidation As Boolean) As Boolean
            Return True
        End Function
        Private Sub chkb_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkb.CheckStateChanged
            ' Runs for both user clicks and code assignments; the flag tells them apart.
            UpdateValue(Not m_CheckStateChanging)
        End Sub
        Private m_TrueCode As String
        <Browsable(True), Category("TRIG"), Description("Code pour 'vrai'")> _
        Public Property GcBooleanTrueCode() As String
            Get
                Return m_TrueCode
            End Get
            Set(ByVal Value As String)
                m_TrueCode = Value
            End Set
        End Property
        Private m_FalseCode As String
        <Browsable(True), Category("TRIG"), Description("Code pour 'faux'")> _
        Public Property GcBooleanFalseCode() As String
            Get
                Return m_FalseCode
            End Get
            Set(ByVal Value As String)
                m_FalseCode = Value
            End Set
        End Property
    End Class

    '------------------------------------------------------------------------
    ' manage checkbox bitmap
    ' 16x16 
    '------------------------------------------------------------------------
    Public Class TCheckboxBitmap
        ''' <summary>
        ''' The three images of one check state; Hot is Nothing when they are built without visual
        ''' styles.
        ''' </summary>
        Public Class StateBitmaps
            Public Sub New(ByVal normal As Bitmap, ByVal hot As Bitmap, ByVal pressed As Bitmap)
                Me.Normal = normal
                Me.Hot = hot
                Me.Pressed = pressed
            End Sub
            Public ReadOnly Normal, Hot, Pressed As Bitmap
        End Class
        '----------------------------------------------------------------
        ' Returns the bitmap depending of the controls states
        '----------------------------------------------------------------
        Public Shared ReadOnly [Default] As New TCheckboxBitmap(True)
        '----------------------------------------------------------------
        ' Constructors
        '----------------------------------------------------------------
        Protected Sub New()
            ' Leaves all three state sets Nothing for a derived class to fill.
            MyBase.New()
        End Sub
        ''' <summary>
        ''' The shared Default instance passes True. As a shared field it is built once, when the
        ''' class is first used, so it reflects the visual-style setting at that moment.
        ''' </summary>
        Protected Sub New(ByVal setDefaults As Boolean)
            MyBase.New()
            If (setDefaults) Then InitDefaults()
        End Sub
        ''' <summary>
        ''' Uses the caller-supplied state sets as they are.
        ''' </summary>
        Public Sub New(ByVal [checked] As StateBitmaps, ByVal [unchecked] As StateBitmaps, ByVal mixed As StateBitmaps)
            MyBase.new()
            m_checked = [checked]
            m_unchecked = [unchecked]
            m_mixed = mixed
        End Sub
        Public ReadOnly Property Checked() As StateBitmaps
            Get
                Return m_checked
            End Get
        End Property
        Public ReadOnly Property Unchecked() As StateBitmaps
            Get
                Return m_unchecked
            End Get
        End Property
        Public ReadOnly Property Mixed() As StateBitmaps
            Get
                Return m_mixed
            End Get
        End Property
        ''' <summary>
        ''' Filled by InitDefaults, by the public constructor or by a derived class.
        ''' </summary>
        Protected m_checked, m_unchecked, m_mixed As StateBitmaps
        '----------------------------------------------------------------
        ' init defaults bitmap
        '----------------------------------------------------------------
        Private Sub InitDefaults()
            Dim normal, pressed, hot As Bitmap

            ' With visual styles, each state gets a themed image for normal, hot and pressed.
            If Application.RenderWithVisualStyles Then
                normal = InitCheckboxBmpVs(VisualStyleElement.Button.CheckBox.CheckedNormal)
                hot = InitCheckboxBmpVs(VisualStyleElement.Button.CheckBox.CheckedHot)
                pressed = InitCheckboxBmpVs(VisualStyleElement.Button.CheckBox.CheckedPressed)
                m_checked = New StateBitmaps(normal, hot, pressed)
                normal = InitCheckboxBmpVs(VisualStyleElement.Button.CheckBox.UncheckedNormal)
                hot = InitCheckboxBmpVs(VisualStyleElement.Button.CheckBox.UncheckedHot)
                pressed = InitCheckboxBmpVs(VisualStyleElement.Button.CheckBox.UncheckedPressed)
                m_unchecked = New StateBitmaps(normal, hot, pressed)
                normal = InitCheckboxBmpVs(VisualStyleElement.Button.CheckBox.MixedNormal)
                hot = InitCheckboxBmpVs(VisualStyleElement.Button.CheckBox.MixedHot)
                pressed = InitCheckboxBmpVs(VisualStyleElement.Button.CheckBox.MixedPressed)
                m_mixed = New StateBitmaps(normal, hot, pressed)
            Else
                ' no hot bitmap
                hot = Nothing

                ' Classic drawing has no hot look, and the mixed state is drawn as an inactive
                ' checked box.
                normal = InitCheckboxBmpStd(ButtonState.Checked)
                pressed = InitCheckboxBmpStd(ButtonState.Checked Or ButtonState.Pushed)
                m_checked = New StateBitmaps(normal, hot, pressed)
                normal = InitCheckboxBmpStd(ButtonState.Normal)
                pressed = InitCheckboxBmpStd(ButtonState.Pushed)
                m_unchecked = New StateBitmaps(normal, hot, pressed)
                normal = InitCheckboxBmpStd(ButtonState.Checked Or ButtonState.Inactive)
                pressed = InitCheckboxBmpStd(ButtonState.Checked Or ButtonState.Inactive Or ButtonState.Pushed)
                m_mixed = New StateBitmaps(normal, hot, pressed)
            End If
        End Sub

        Private Shared Function InitCheckboxBmpStd(ByVal state As ButtonState) As Bitmap
            Dim bmp As New Bitmap(16, 16)
            Dim g As Graphics = Graphics.FromImage(bmp)
            ' Flat is always added to the requested state. The graphics object is released here,
            ' and the bitmap goes to the caller.
            ControlPaint.DrawCheckBox(g, New Rectangle(New Point(0, 0), bmp.Size), state Or ButtonState.Flat)
            g.Dispose()
            Return bmp
        End Function
        Private Shared Function InitCheckboxBmpVs(ByVal ve As VisualStyleElement) As Bitmap
            Dim bmp As New Bitmap(16, 16)
            Dim g As Graphics = Graphics.FromImage(bmp)
            ' Paints the themed element's background over the whole 16x16 bitmap.
            Dim lnv As New VisualStyleRenderer(ve)
            lnv.DrawBackground(g, New Rectangle(New Point(0, 0), bmp.Size))
            g.Dispose()
            Return bmp
        End Function
    End Class
End Namespace
