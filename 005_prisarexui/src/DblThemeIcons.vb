''' <summary>
''' Supplies named icons from a theme style, each with a built-in fallback, plus cached bitmap
''' copies at 16 and 32 pixels. Each Icon property asks the style for its name and passes a system
''' icon or an embedded resource as the default. The Bmp16 and Bmp32 properties go through
''' GetBitmap. GetBitmap calls the matching Icon property by reflection, resizes the icon and
''' converts it, then stores the result in m_bmp. Later calls therefore return the same Bitmap
''' instance.
''' </summary>
Public Class DblThemeIcons

    Private m_stl As DblTheme.Style
    ''' <summary>
    ''' Keys look like "warning:16x16", made from the lowercased id plus the size, so there is one
    ''' entry for each icon and size.
    ''' </summary>
    Private m_bmp As New Dictionary(Of String, Bitmap)

    Public Sub New(ByVal stl As DblTheme.Style)
        m_stl = stl
    End Sub

    Private Function GetBitmap(ByVal id As String, ByVal size As Size, ByVal icon As Icon) As Bitmap

        Dim rv As Bitmap = Nothing
        Dim fullid As String = String.Format("{0}:{1}x{2}", id.ToLower, size.Width, size.Height)
        If m_bmp.TryGetValue(fullid, rv) Then Return rv

        ' if there's no icon, call the property getter. we do it this way because
        ' the default implement of property creates an icon from My.Resources that
        ' we don't want to allocate unless we actually need it.
        If icon Is Nothing Then
            ' The id is used as a property name, so it must name one of the Icon properties below.
            ' The callers pass "Warning", "Accept" and so on, in the properties' own casing.
            icon = CType(Me.GetType.InvokeMember(id, Reflection.BindingFlags.GetProperty, Nothing, Me, Nothing), Icon)
        End If

        ' Example: a 32x32 theme icon requested at 16x16 is re-created through the Icon(Icon,
        ' Size) constructor, which picks the closest image the icon holds.
        If icon.Size <> size Then
            icon = New Icon(icon, size)
        End If

        rv = icon.ToBitmap
        m_bmp(fullid) = rv
        Return rv

    End Function

    Private Function GetBitmap16(ByVal id As String) As Bitmap
        Return GetBitmap(id, New Size(16, 16), Nothing)
    End Function
    Private Function GetBitmap32(ByVal id As String) As Bitmap
        Return GetBitmap(id, New Size(32, 32), Nothing)
    End Function

    Public ReadOnly Property Warning() As Icon
        Get
            Return m_stl.GetIcon("warning", SystemIcons.Warning)
        End Get
    End Property
    Public ReadOnly Property WarningBmp16() As Bitmap
        Get
            Return Me.GetBitmap16("Warning")
        End Get
    End Property

    Public ReadOnly Property WarningBmp32() As Bitmap
        Get
            Return Me.GetBitmap32("Warning")
        End Get
    End Property

    Public ReadOnly Property Accept() As Icon
        Get
            Return m_stl.GetIcon("Accept", SystemIcons.Information)
        End Get
    End Property
    Public ReadOnly Property AcceptBmp16() As Bitmap
        Get
            Return Me.GetBitmap16("Accept")
        End Get
    End Property
    Public ReadOnly Property AcceptBmp32() As Bitmap
        Get
            Return Me.GetBitmap32("Accept")
        End Get
    End Property

    Public ReadOnly Property Search() As Icon
        Get
            Return m_stl.GetIcon("Search", My.Resources.search)
        End Get
    End Property
    Public ReadOnly Property SearchBmp16() As Bitmap
        Get
            Return Me.GetBitmap16("Search")
        End Get
    End Property
    Public ReadOnly Property SearchBmp32() As Bitmap
        Get
            Return Me.GetBitmap32("Search")
        End Get
    End Property

    Public ReadOnly Property Table() As Icon
        Get
            Return m_stl.GetIcon("Table", My.Resources.table)
        End Get
    End Property
    Public ReadOnly Property TableBmp16() As Bitmap
        Get
            Return Me.GetBitmap16("Table")
        End Get
    End Property
    Public ReadOnly Property TableBmp32() As Bitmap
        Get
            Return Me.GetBitmap32("Table")
        End Get
    End Property

    Public ReadOnly Property Help() As Icon
        Get
            Return m_stl.GetIcon("Help", SystemIcons.Information)
        End Get
    End Property
    Public ReadOnly Property HelpBmp16() As Bitmap
        Get
            Return Me.GetBitmap16("Help")
        End Get
    End Property
    Public ReadOnly Property HelpBmp32() As Bitmap
        Get
            Return Me.GetBitmap32("Help")
        End Get
    End Property

End Class
