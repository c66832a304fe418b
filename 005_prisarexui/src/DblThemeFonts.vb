' Parses font description strings from a theme and caches them, and lets a theme give fonts names.
' mFonts maps each description string to its parsed Font, so each distinct string is converted
' once. mNames maps theme-given names to those same Font objects. GetFontFromXmlElement reuses or
' registers a named element, and sends an unnamed one straight to the string cache. GetFontVariant
' rebuilds a description from an existing font and feeds it through the same cache.
Imports System.Text
Imports System.Xml

Public Class DblThemeFonts
    ''' <summary>
    ''' Both dictionaries compare keys case-insensitively with the invariant culture, so "Tahoma,
    ''' 9pt" and "tahoma, 9PT" share one entry.
    ''' </summary>
    Private mNames As New Dictionary(Of String, Font)(StringComparer.InvariantCultureIgnoreCase)
    Private mFonts As New Dictionary(Of String, Font)(StringComparer.InvariantCultureIgnoreCase)

    Public Function RegisterFont(ByVal name As String, ByVal font As String) As Font
        ' try same font with different name
        Dim f As Font = Nothing
        If Not mFonts.TryGetValue(font, f) Then
            f = DblTheme.ConvertFromInvariantString(Of Font)(font)
            mFonts(font) = f
        End If
        ' replace existing font with the same name
        mNames(name) = f
        Return f
    End Function

    Public Function GetNamedFont(ByVal name As String) As Font
        Dim f As Font = Nothing
        mNames.TryGetValue(name, f)
        Return f
    End Function

    Private Function GetFont(ByVal font As String) As Font
        Dim f As Font = Nothing
        mFonts.TryGetValue(font, f)
        If f Is Nothing Then
            f = DblTheme.ConvertFromInvariantString(Of Font)(font)
            mFonts(font) = f
        End If
        Return f
    End Function

    Public Function GetFontFromXmlElement(ByVal e As XmlElement) As Font

        Dim f As Font = Nothing
        Dim s As String = e.GetAttribute("name")

        If Not String.IsNullOrEmpty(s) Then
            ' The first registration of a name wins here: a later element with the same name gets
            ' the earlier font, and its own text is ignored.
            f = GetNamedFont(s)
            If f Is Nothing Then
                f = RegisterFont(s, e.InnerText)
            End If
        Else
            f = GetFont(e.InnerText)
        End If

        Return f

    End Function

    Public Function GetFontVariant(ByVal ref As Font, ByVal style As FontStyle) As Font

        ' build the font
        Dim s As New StringBuilder
        s.Append(ref.FontFamily.Name)
        ' Example: a 9-point Tahoma gives "Tahoma, 9pt", and Bold adds ", style=Bold". Invariant
        ' formatting writes 8.25 with a point, never a comma.
        s.AppendFormat(", {0}{1}", ref.Size.ToString(System.Globalization.NumberFormatInfo.InvariantInfo), UnitNames(ref.Unit))

        If style <> Drawing.FontStyle.Regular Then
            s.AppendFormat(", style={0}", style)
        End If

        Return GetFont(s.ToString)

    End Function

    Private Shared UnitNames As New Dictionary(Of GraphicsUnit, String)
    Shared Sub New()
        ' mappings to convert "unit" of a font (eg. inch) to an abbreviated, readable
        ' form in the theme (eg "in").
        With UnitNames
            .Add(GraphicsUnit.Display, "display")
            .Add(GraphicsUnit.Document, "doc")
            .Add(GraphicsUnit.Inch, "in")
            .Add(GraphicsUnit.Millimeter, "mm")
            .Add(GraphicsUnit.Pixel, "px")
            .Add(GraphicsUnit.Point, "pt")
            .Add(GraphicsUnit.World, "world")
        End With
    End Sub

End Class
