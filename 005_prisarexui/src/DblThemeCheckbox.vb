''' <summary>
''' Builds checkbox state images from a theme style and falls back to the library defaults one image
''' at a time. The constructor calls InitStateBitmaps once for each of the checked, unchecked and
''' mixed states. Each call looks up "&lt;state&gt;-normal", "-hot" and "-pressed" icons, so a theme
''' may override only some of the nine images.
''' </summary>
Public Class DblThemeCheckbox
    Inherits trig.Windows.TCheckboxBitmap

    Public Sub New(ByVal stl As DblTheme.Style)

        m_checked = InitStateBitmaps(stl, "checked", trig.Windows.TCheckboxBitmap.[Default].Checked)
        m_unchecked = InitStateBitmaps(stl, "unchecked", trig.Windows.TCheckboxBitmap.[Default].Unchecked)
        m_mixed = InitStateBitmaps(stl, "mixed", trig.Windows.TCheckboxBitmap.[Default].Mixed)

    End Sub

    Private Function InitStateBitmaps(ByVal stl As DblTheme.Style, ByVal sname As String, ByVal def As trig.Windows.TCheckboxBitmap.StateBitmaps) _
        As trig.Windows.TCheckboxBitmap.StateBitmaps

        ' A Nothing default is passed, so a missing icon comes back as Nothing and the matching
        ' default bitmap is used below.
        Dim normal As Bitmap = stl.GetIconAsBitmap(sname & "-normal", Nothing)
        If normal Is Nothing Then normal = def.Normal

        Dim hot As Bitmap = stl.GetIconAsBitmap(sname & "-hot", Nothing)
        If hot Is Nothing Then hot = def.Hot

        Dim pressed As Bitmap = stl.GetIconAsBitmap(sname & "-pressed", Nothing)
        If pressed Is Nothing Then pressed = def.Pressed

        Return New trig.Windows.TCheckboxBitmap.StateBitmaps(normal, hot, pressed)

    End Function

End Class
