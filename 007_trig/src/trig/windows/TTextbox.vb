' Wraps the inner control tb in a TControl so that typed text is validated and stored as a typed
' value. ValidateInternal picks a TTextValidator mode from the datatype or an explicit mode. It
' hands the parsed value to SetControlValue, which stores it in the base value only when it
' differs. Setting TValue goes the other way and formats the value back into text through
' TFormatString or DefaultFormatString. Validation runs on tb's Validating event, on TValidate
' and, optionally, on each text change. Writes to Text from code raise m_TextChanging so they skip
' that last path.
Imports System.ComponentModel
Imports [lib] = trig.trig_lib
Namespace trig.windows
Partial Public Class TTextbox
    Inherits TControl

    Public Enum Datatype
        Text
        T_Decimal
        T_Integer
        T_Date
        T_Time
        T_DateTime
    End Enum
    Public Enum TextAlignment
        [Default]
        Left
        Center
        Right
    End Enum
    Public Enum DoubleClickBehavior
        None
        SetDefaultValue
    End Enum
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        InitInstance()
    End Sub

    Protected m_ValidateOnTextChanges As Boolean = False
    Protected m_CancelValidationOnError As Boolean = False

    ''' <summary>
    ''' True only while the Text setter writes to tb, so tb_TextChanged does not validate text
    ''' written by code.
    ''' </summary>
    Private m_TextChanging As Boolean = False

    Private m_TextAlign As TextAlignment = TextAlignment.Default
    Private m_Datatype As Datatype = Datatype.Text
    ''' <summary>
    ''' VmDefault means the mode is derived from m_Datatype in ValidateInternal.
    ''' </summary>
    Private m_ValidationMode As TTextValidationMode = TTextValidationMode.VmDefault
    ''' <summary>
    ''' Used only by DefaultFormatString for T_Decimal, and only when the value is next formatted
    ''' into text.
    ''' </summary>
    Private m_Precision As Integer = 0

    Private m_DoubleClickBehavior As DoubleClickBehavior = DoubleClickBehavior.None

    ''' <summary>
    ''' True while tb shows the error colours. The two colour fields are captured only on the first
    ''' failure, so a repeated failure never saves red as the colour to restore.
    ''' </summary>
    Private m_ValidationError As Boolean
    Private m_ValidationBackColor As Color
    Private m_ValidationForeColor As Color

    Private Sub InitInstance()
        SetInnerControl(tb)
    End Sub

    ''' <summary>
    ''' Returns a composite format for String.Format, or empty when none applies: Text, T_Integer,
    ''' and T_Decimal with precision 0. For example, T_Decimal with precision 2 gives "{0:0.00}", so
    ''' 3.14159 shows as 3.14 with the culture's decimal separator.
    ''' </summary>
    <System.ComponentModel.Category("TRIG")> ReadOnly Property DefaultFormatString() As String
        Get
            Dim fs As String = String.Empty
            Dim d As Date

            Select Case m_Datatype
                Case Datatype.T_Date
                    fs = System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern

                Case Datatype.T_Time
                    fs = System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortTimePattern

                Case Datatype.T_DateTime
                    d = TDateValue
                    ' A DateTime value at exactly midnight shows as a date only. NullDate and any
                    ' value with a time of day show date and time.
                    If d <> TDateTime.NullDate AndAlso d.TimeOfDay = TimeSpan.Zero Then
                        fs = System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern
                    Else
                        fs = System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern _
                                                                   & " " _
                                                                   & System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortTimePattern
                    End If

                Case Datatype.T_Decimal
                    If m_Precision > 0 Then fs = "0." & New String("0"c, m_Precision)
            End Select

            If Len(fs) = 0 Then Return String.Empty
            Return "{0:" & fs & "}"

        End Get
    End Property

    <DefaultValue("")> <Category("Textbox")> Overrides Property Text() As String
        Get
            Return tb.Text
        End Get
        Set(ByVal Value As String)
            ' The flag is cleared right after the write, so only changes made through this setter
            ' are kept out of text-change validation.
            m_TextChanging = True
            tb.Text = Value
            m_TextChanging = False
        End Set
    End Property
    <Category("Textbox"), DefaultValue(False)> Property Multiline() As Boolean
        Get
            Return tb.Multiline
        End Get
        Set(ByVal Value As Boolean)
            tb.Multiline = Value
        End Set
    End Property
    <DefaultValue(False), Category("Textbox")> Property AcceptsReturn() As Boolean
        Get
            Return tb.AcceptsReturn
        End Get
        Set(ByVal Value As Boolean)
            tb.AcceptsReturn = Value
        End Set
    End Property
    <DefaultValue(System.Windows.Forms.CharacterCasing.Normal), Category("Textbox")> Property CharacterCasing() As CharacterCasing
        Get
            Return tb.CharacterCasing
        End Get
        Set(ByVal Value As CharacterCasing)
            tb.CharacterCasing = Value
        End Set
    End Property
    <Category("Textbox"), DefaultValue(ControlChars.NullChar)> Property PasswordChar() As Char
        Get
            Return tb.PasswordChar
        End Get
        Set(ByVal Value As Char)
            tb.PasswordChar = Value
        End Set
    End Property
    <Category("Textbox"), DefaultValue(BorderStyle.Fixed3D)> Property TextboxBorderStyle() As BorderStyle
        Get
            Return tb.BorderStyle
        End Get
        Set(ByVal Value As BorderStyle)
            tb.BorderStyle = Value
        End Set
    End Property
    <Category("Textbox")> Property TextboxBackColor() As Color
        Get
            Return tb.BackColor
        End Get
        Set(ByVal Value As System.Drawing.Color)
            tb.BackColor = Value
        End Set
    End Property

    <System.ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
     Friend Overridable Function ShouldSerializeTextboxBackColor() As Boolean
        ' Follows the WinForms ShouldSerialize convention: the designer persists this colour only
        ' when it differs from SystemColors.Window.
        Return tb.BackColor <> System.Drawing.SystemColors.Window
    End Function

    <Category("TRIG")> <Browsable(True)> <DefaultValue(Datatype.Text)> <Description("Type des données attendues")> Property TDatatype() As Datatype
        Get
            Return m_Datatype
        End Get
        Set(ByVal Value As Datatype)
            m_Datatype = Value
            ' Default alignment depends on the datatype, so it must be recomputed whenever the
            ' datatype changes.
            ResetTextAlign()
        End Set
    End Property
    <Category("TRIG")> <Browsable(True)> <DefaultValue(TTextValidationMode.VmDefault)> <Description("Mode de validation des données (si pas induit pas le type)")> Property TValidationMode() As TTextValidationMode
        Get
            Return m_ValidationMode
        End Get
        Set(ByVal Value As TTextValidationMode)
            m_ValidationMode = Value
            ResetTextAlign()
        End Set
    End Property
    <Category("TRIG")> <Browsable(True)> <DefaultValue(False)> Overridable Property TValidateOnTextChanges() As Boolean
        Get
            Return m_ValidateOnTextChanges
        End Get
        Set(ByVal Value As Boolean)
            m_ValidateOnTextChanges = Value
        End Set
    End Property
    <Category("TRIG")> <Browsable(True)> <DefaultValue(False)> Property TCancelValidationOnError() As Boolean
        Get
            Return m_CancelValidationOnError
        End Get
        Set(ByVal Value As Boolean)
            m_CancelValidationOnError = Value
        End Set
    End Property
    <Category("TRIG")> <Browsable(True)> <DefaultValue(32767)> <Description("Nombre maximum de caractères")> Property TMaxLength() As Integer
        Get
            Return tb.MaxLength
        End Get
        Set(ByVal Value As Integer)
            tb.MaxLength = Value
        End Set
    End Property
    <Category("TRIG")> <Browsable(True)> <DefaultValue(0)> <Description("Précision numérique (nombre de décimales)")> Property TPrecision() As Integer
        Get
            Return m_Precision
        End Get
        Set(ByVal Value As Integer)
            ' The text is not reformatted here; the new precision shows only when
            ' UpdateControlFromValue next runs.
            m_Precision = Value
        End Set
    End Property

    <Category("TRIG")> <Browsable(True)> <DefaultValue(TextAlignment.Default)> <Description("Alignement du texte")> Property TTextAlign() As TextAlignment
        Get
            Return m_TextAlign
        End Get
        Set(ByVal Value As TextAlignment)
            m_TextAlign = Value
            ResetTextAlign()
        End Set
    End Property

    <Category("TRIG")> <Browsable(True)> <DefaultValue(DoubleClickBehavior.None)> <Description("Réaction à l'évenement DoubleClick")> Property TDoubleClickBehavior() As DoubleClickBehavior
        Get
            Return m_DoubleClickBehavior
        End Get
        Set(ByVal Value As DoubleClickBehavior)
            m_DoubleClickBehavior = Value
        End Set
    End Property

    ''' <summary>
    ''' Computed on each read, so it is hidden from designer serialization.
    ''' </summary>
    <Category("TRIG")> <Browsable(True)> <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> <Description("Valeur par défaut")> Overridable ReadOnly Property TDefaultValue() As Object
        Get
            ' Text, T_Integer and T_Decimal have no default, so applying it clears the field.
            ' T_Time yields the current time on 1/1/0001, the Date that time validation gives.
            Select Case Me.TDatatype
                Case Datatype.T_Date
                    Return Date.Today
                Case Datatype.T_Time
                    Return Date.MinValue.Add(Date.Now.TimeOfDay)
                Case Datatype.T_DateTime
                    Return Date.Now
            End Select
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' An explicit alignment wins. Default right-aligns T_Integer and T_Decimal and left-aligns
    ''' everything else.
    ''' </summary>
    Private Sub ResetTextAlign()
        Dim ta As System.Windows.Forms.HorizontalAlignment
        Select Case m_TextAlign
            Case TextAlignment.Left
                ta = HorizontalAlignment.Left
            Case TextAlignment.Center
                ta = HorizontalAlignment.Center
            Case TextAlignment.Right
                ta = HorizontalAlignment.Right
            Case Else
                Select Case m_Datatype
                    Case Datatype.T_Integer, Datatype.T_Decimal
                        ta = HorizontalAlignment.Right
                    Case Else
                        ta = HorizontalAlignment.Left
                End Select
        End Select
        tb.TextAlign = ta
    End Sub

    ''' <summary>
    ''' TextChanged stores the value without rewriting the text and never shows error colours.
    ''' ControlValidation shows them. GlobalValidation also counts empty text as an error when TNull
    ''' is off.
    ''' </summary>
    Private Enum ValidationCause
        TextChanged = 1
        ControlValidation = 2
        GlobalValidation = 3
    End Enum

    ''' <summary>
    ''' Format precedence is TFormatString, then DefaultFormatString, then plain NStr conversion; a
    ''' Nothing value clears the text.
    ''' </summary>
    Private Sub UpdateControlFromValue()
        Dim v As Object = Me.TValue
        If v Is Nothing Then
            Me.Text = Nothing
        Else
            Dim fs As String = Me.TFormatString
            If Len(fs) = 0 Then fs = DefaultFormatString
            If Len(fs) = 0 Then
                Me.Text = [lib].NStr(v)
            Else
                Me.Text = String.Format(fs, v)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calls SetValue, passing True unlike the TValue setter, only when the value really changes.
    ''' Nothing and DBNull count as the same empty value, and other values are compared after
    ''' converting both to the datatype. For example, with T_Integer holding 42 and v = 42, SetValue
    ''' is skipped, but the text is still reformatted when updateControl is set.
    ''' </summary>
    Protected Sub SetControlValue(ByVal v As Object, ByVal updateControl As Boolean)
        Dim c As Boolean
        Dim b As Object = MyBase.TValue

        If v Is Nothing Or v Is DBNull.Value Then
            c = Not (b Is Nothing Or b Is DBNull.Value)
        Else
            If b Is Nothing Or b Is DBNull.Value Then
                c = True
            Else
                Select Case Me.TDatatype
                    Case Datatype.T_Integer
                        c = ([lib].NInteger(v) <> [lib].NInteger(b))
                    Case Datatype.T_Decimal
                        c = ([lib].NDec(v) <> [lib].NDec(b))
                    Case Datatype.T_Date, Datatype.T_Time, Datatype.T_DateTime
                        c = ([lib].NDate(v) <> [lib].NDate(b))
                    Case Else
                        ' Text is compared ordinally, so a change of letter case counts as a
                        ' change.
                        c = (0 <> String.CompareOrdinal([lib].NStr(v), [lib].NStr(b)))
                End Select
            End If
        End If

        If c Then Me.SetValue(v, True)
        If updateControl Then Me.UpdateControlFromValue()

    End Sub
    ''' <summary>
    ''' Returns True when the text is acceptable. A read-only control always passes and leaves its
    ''' value untouched. Empty text clears the value.
    ''' </summary>
    Private Function ValidateInternal(ByVal cause As ValidationCause) As Boolean
        Dim s As String
        Dim n As Object
        Dim ne As Boolean
        Dim vm As TTextValidationMode
        Dim ig As Boolean

        s = Me.Text
        ne = False

        ' Only causes other than TextChanged rewrite the text in formatted form, so text being
        ' typed is not replaced under the user.
        ig = Not (cause = ValidationCause.TextChanged)

        If Me.TReadOnly Then
            ne = False
        ElseIf Len(s) = 0 Then
            SetControlValue(Nothing, ig)
            If Not Me.TNull Then ne = (cause = ValidationCause.GlobalValidation)
        Else
            'Mode de validation*****************************************

            'mode de validation explicite
            vm = m_ValidationMode

            'si default, on choisi en fonction du type de donnee
            If vm = TTextValidationMode.VmDefault Then
                Select Case m_Datatype
                    Case Datatype.T_Integer
                        vm = TTextValidationMode.VmInteger
                    Case Datatype.T_Decimal
                        vm = TTextValidationMode.VmDecimal
                    Case Datatype.T_Date
                        vm = TTextValidationMode.VmDate
                    Case Datatype.T_DateTime
                        vm = TTextValidationMode.VmDateTime
                    Case Datatype.T_Time
                        vm = TTextValidationMode.VmTime
                    Case Else
                        vm = TTextValidationMode.VmNone
                End Select
            End If

            ne = Not TTextValidator.Validate(s, vm, n)

            If Not ne Then

                ' The parsed value is stored only when the mode matches the datatype. For example,
                ' VmDate on a Text field checks the date but leaves the stored value unchanged.
                ' Unmatched modes store the raw text that Validate returned.
                Select Case vm
                    Case TTextValidationMode.VmDecimal
                        If m_Datatype = Datatype.T_Decimal Then SetControlValue(n, ig)
                    Case TTextValidationMode.VmInteger
                        If m_Datatype = Datatype.T_Integer Then SetControlValue(n, ig)
                    Case TTextValidationMode.VmDate
                        If m_Datatype = Datatype.T_Date Then SetControlValue(n, ig)

                    Case TTextValidationMode.VmDateTime
                        If m_Datatype = Datatype.T_DateTime Then SetControlValue(n, ig)

                    Case TTextValidationMode.VmTime
                        If m_Datatype = Datatype.T_Time Then SetControlValue(n, ig)

                    Case Else
                        SetControlValue(n, ig)
                End Select
            End If

        End If

        If ne Then
            ' Failures during typing leave the colours alone, but a success on any cause, typing
            ' included, restores them below.
            If cause <> ValidationCause.TextChanged Then
                If Not m_ValidationError Then
                    m_ValidationError = True
                    m_ValidationBackColor = tb.BackColor
                    m_ValidationForeColor = tb.ForeColor
                End If

                tb.BackColor = Color.FromKnownColor(System.Drawing.KnownColor.Red)
                tb.ForeColor = SystemColors.HighlightText
            End If
        Else
            If m_ValidationError Then
                m_ValidationError = False
                tb.BackColor = m_ValidationBackColor
                tb.ForeColor = m_ValidationForeColor
            End If
        End If
        Return Not ne
    End Function

    Public Overrides Property TValue() As Object
        Get
            Return MyBase.TValue
        End Get
        Set(ByVal v As Object)
            SetValue(v, False)
            UpdateControlFromValue()
        End Set
    End Property
    ''' <summary>
    ''' Emptiness is judged from the displayed text, not from the stored value.
    ''' </summary>
    Public Overrides ReadOnly Property TValueIsNull() As Boolean
        Get
            Return Len(Text) = 0
        End Get
    End Property

    Public Overrides Function TValidate(ByVal bGlobalValidation As Boolean) As Boolean
        Dim vc As ValidationCause
        If bGlobalValidation Then
            vc = ValidationCause.GlobalValidation
        Else
            vc = ValidationCause.ControlValidation
        End If
        Return ValidateInternal(vc)
    End Function
    Overloads Sub [Select](ByVal start As Integer, ByVal length As Integer, ByVal focus As Boolean)
        ' Focus is taken first, then the selection is set on tb.
        If focus Then Me.Focus()
        tb.Select(start, length)
    End Sub
    Overloads Sub [Select](ByVal start As Integer, ByVal length As Integer)
        Me.Select(start, length, False)
    End Sub
    Public Sub SelectAll(ByVal focus As Boolean)
        If focus Then Me.Focus()
        tb.SelectAll()
    End Sub
    Public Sub SelectAll()
        SelectAll(False)
    End Sub

    Protected Overrides Sub OnTAccessModeChanged(ByVal e As System.EventArgs)
        MyBase.OnTAccessModeChanged(e)
        ' A read-only box is also taken out of the tab order.
        Dim b As Boolean = (TReadOnly)
        tb.ReadOnly = b
        tb.TabStop = Not (b)
    End Sub

    Private Sub tb_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb.Enter
        If TReadOnly Then
            Trace.WriteLine("TTextBox.tb_Enter: " & Name & ", ReadOnly")
        Else
            Trace.WriteLine("TTextBox.tb_Enter: " & Name)
            ' Selecting all on entry lets the next keystroke replace the whole entry; read-only
            ' boxes keep their selection.
            tb.SelectAll()
        End If
    End Sub
    Private Sub tb_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles tb.KeyPress
        ' Backspace hits an empty case and, like ESC, is not forwarded to this control's KeyPress.
        ' With T_Integer every other non-digit is swallowed, so a minus sign or separator cannot
        ' be typed.
        Select Case e.KeyChar
            Case ChrW(8) '0x08 backspace
            Case ChrW(27) '0x1B ESC
                Exit Sub
            Case Else
                If m_Datatype = Datatype.T_Integer Then
                    If e.KeyChar < "0" Or e.KeyChar > "9" Then
                        e.Handled = True
                        Exit Sub
                    End If
                End If
                OnKeyPress(e)
        End Select
    End Sub

    Private Sub tb_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tb.KeyDown
        ' Back and Escape are kept from this control's KeyDown, matching tb_KeyPress.
        Select Case e.KeyCode
            Case Keys.Back
            Case Keys.Escape
                Exit Sub
            Case Else
                OnKeyDown(e)
        End Select
    End Sub
    Private Sub tb_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tb.KeyUp
        ' Back and Escape are kept from this control's KeyUp, matching tb_KeyPress.
        Select Case e.KeyCode
            Case Keys.Back
            Case Keys.Escape
                Exit Sub
            Case Else
                OnKeyUp(e)
        End Select
    End Sub
    Private Sub tb_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles tb.Validating

        Dim vc As ValidationCause
        ' With cancel-on-error, validation runs as global, so empty text in a non-nullable box
        ' also fails. Cancelling then keeps focus in the box.
        If m_CancelValidationOnError Then
            vc = ValidationCause.GlobalValidation
        Else
            vc = ValidationCause.ControlValidation
        End If
        If Not ValidateInternal(vc) Then
            If m_CancelValidationOnError Then e.Cancel = True
        End If
    End Sub
    Private Sub tb_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb.DoubleClick
        Select Case Me.TDoubleClickBehavior
            Case DoubleClickBehavior.SetDefaultValue
                TSetDefaultValue()
        End Select
    End Sub

    Private Sub tb_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tb.TextChanged
        ' OnTextChanged is forwarded on every change, including text written by code.
        If m_ValidateOnTextChanges And Not m_TextChanging Then ValidateInternal(ValidationCause.TextChanged)
        OnTextChanged(e)
    End Sub

    Public Sub TSetDefaultValue()
        ' Read-only controls ignore the request.
        If Me.TReadOnly Then Exit Sub

        ' Goes through the TValue setter, which stores without comparing and reformats the text.
        ' Selecting all afterwards lets typing replace the default.
        TValue = TDefaultValue
        tb.SelectAll()

    End Sub
End Class
End Namespace
