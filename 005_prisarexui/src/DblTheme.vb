' Loads an XML theme through a DblThemeLoader into a tree of named Style objects and applies them
' to Windows Forms controls. Loading reads the document, merging it into a template document first
' when a template attribute is set. It then registers fonts and walks the nested Style elements
' depth first, so each style is created after its parent and copies the nearest ancestor's font.
' Styles are kept in a case-insensitive dictionary keyed by slash-separated paths such as
' /Main/Button, and unknown paths resolve to the root default style. A shared Current theme must
' be set through SetCurrentTheme or LoadTheme before SetDefaultStyle is used.
Imports trig
Imports trig.windows
Imports System.IO
Imports System.Xml
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Text

''' <summary>
''' Represents a skin to customize UI.
''' </summary>
Public Class DblTheme
    Implements IComparable(Of DblTheme)

    ' ***************************************************************************************** '

    Public Shared ReadOnly DblIcon As Drawing.Icon = My.Resources.dbl
    ''' <summary>
    ''' Taille d'un bouton standard de Windows Forms
    ''' </summary>
    Public Shared ReadOnly CmdButtonMinButtonSize As Size = New Size(75, 23)

    ''' <summary>
    ''' Separator of style paths; a style named Button under a top-level style Main gets the path
    ''' /Main/Button, and ref attributes use the same form.
    ''' </summary>
    Private Const PathSeparator As Char = "/"c

    ''' <summary>
    ''' Backs Current; it stays Nothing until SetCurrentTheme runs, or LoadTheme runs with
    ''' setCurrent True.
    ''' </summary>
    Private Shared _Current As DblTheme


    Public Shared ReadOnly Property Current() As DblTheme
        Get
            Return _Current
        End Get
    End Property

    ''' <summary>
    ''' Applies the current theme's default style to each given control without descending into its
    ''' children, and gives every Form among them the shared DblIcon. A current theme must already
    ''' be set, because Current is read without a check; if that theme has no default style, nothing
    ''' is changed.
    ''' </summary>
    Public Shared Sub SetDefaultStyle(ByVal ParamArray controls As Control())
        Dim s As DblTheme.Style = DblTheme.Current.Default

        If s Is Nothing Then Return

        For Each c As Control In controls
            s.SetControlStyle(c, False)

            If TypeOf c Is Form Then
                Dim frm As Form = DirectCast(c, Form)
                frm.Icon = DblIcon
            End If
        Next
    End Sub

    Public Shared Sub SetCurrentTheme(ByVal th As DblTheme)
        _Current = th
    End Sub ' SetCurrent

    ''' <summary>
    ''' Builds a theme from a loader path and optionally makes it current. Any exception raised
    ''' while loading is logged and Nothing is returned. The current theme is replaced only after
    ''' construction succeeded, so a failed load leaves Current as it was.
    ''' </summary>
    Public Shared Function LoadTheme(ByVal path As String, ByVal setCurrent As Boolean) As DblTheme
        Try
            Dim th As New DblTheme(path)
            If setCurrent Then SetCurrentTheme(th)

            Return th
        Catch ex As Exception
            TLog.LogWrite(ex)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Parses text with the type's TypeConverter in the invariant culture, so theme files read the
    ''' same on every machine; for example "75, 23" becomes a Size with width 75 and height 23.
    ''' </summary>
    Friend Shared Function ConvertFromInvariantString(Of T)(ByVal value As String) As T
        Dim cv As TypeConverter = TypeDescriptor.GetConverter(GetType(T))
        Return CType(cv.ConvertFromInvariantString(value), T)
    End Function

    ''' <summary>
    ''' Inverse of ConvertFromInvariantString, producing invariant-culture text for a value of type
    ''' T.
    ''' </summary>
    Friend Shared Function ConvertToInvariantString(Of T)(ByVal value As T) As String
        Dim cv As TypeConverter = TypeDescriptor.GetConverter(GetType(T))
        Return cv.ConvertToInvariantString(value)
    End Function

    ' ***************************************************************************************** '

    Public Sub New()
        MyBase.New()
        ' An empty theme still gets a grid style, built around its initial empty default style.
        m_gridstl = New DblDataGridViewStyle(Me)
    End Sub

    Public Sub New(ByVal path As String)
        MyBase.New()

        ' An empty path leaves the theme unloaded, holding only its initial empty default style.
        If String.IsNullOrEmpty(path) Then Return

        LoadTheme(New DblThemeLoader(path))
        ' The grid style is created only after loading has finished, once fonts and styles are in
        ' place.
        m_gridstl = New DblDataGridViewStyle(Me)
    End Sub

    Public Sub New(ByVal ld As DblThemeLoader)
        MyBase.New()

        LoadTheme(ld)
        m_gridstl = New DblDataGridViewStyle(Me)
    End Sub


    ''' <summary>
    ''' Loader kept after loading; Location and icon lookups go through it.
    ''' </summary>
    Private m_ld As DblThemeLoader
    Private m_name As String

    ''' <summary>
    ''' Initial empty default style; loading replaces it with the style built from the document
    ''' root.
    ''' </summary>
    Private m_default As New Style(Me, Nothing, String.Empty)
    ''' <summary>
    ''' Every non-root style, keyed by its path. Lookups ignore case under the current culture, so
    ''' /main/button and /Main/Button reach the same entry, and a later style with the same path
    ''' replaces the earlier one.
    ''' </summary>
    Private m_styles As New Dictionary(Of String, Style)(StringComparer.CurrentCultureIgnoreCase)
    Private m_fonts As New DblThemeFonts

    Private m_icons As DblThemeIcons

    Private m_gridstl As DblDataGridViewStyle

    ''' <summary>
    ''' Reads the theme document and builds all styles. With a template attribute, the named
    ''' template document is loaded and this document is merged into it, so this theme's values
    ''' override the template's and everything else comes from the template. Without a template, a
    ''' base attribute is only passed to the loader's SetParent. The name is read before the merge,
    ''' so the theme keeps its own name rather than the template's.
    ''' </summary>
    Private Sub LoadTheme(ByVal ld As DblThemeLoader)
        Dim doc As XmlDocument = ld.LoadThemeDoc()
        Dim nm As String = doc.DocumentElement.GetAttribute("name")
        Dim tmp As String = doc.DocumentElement.GetAttribute("template")
        Dim tmpLd As DblThemeLoader = Nothing
        Dim tmpDoc As XmlDocument = Nothing

        If Not String.IsNullOrEmpty(tmp) Then
            tmpLd = ld.SetParent(tmp)
            If tmpLd IsNot Nothing Then
                tmpDoc = tmpLd.LoadThemeDoc()
                If tmpDoc IsNot Nothing Then
                    MergeThemes(tmpDoc.DocumentElement, doc.DocumentElement)

                    doc = tmpDoc
                End If
            End If
        Else
            tmp = doc.DocumentElement.GetAttribute("base")

            If Not String.IsNullOrEmpty(tmp) Then
                ld.SetParent(tmp)
            End If
        End If

        ' Fonts are registered before styles because Style.InitFromXmlElement resolves Font
        ' elements through this theme's Fonts.
        LoadFonts(doc)

        m_name = nm
        ' The loader is stored before the style walk, since each style uses it to load its icons.
        m_ld = ld
        ' The document root becomes the default style, and its Style children are loaded
        ' recursively beneath it.
        LoadTheme(Nothing, doc.DocumentElement)
    End Sub

    ''' <summary>
    ''' Creates one style from a Style element or the root, then recurses into its Style children
    ''' depth first. A ref attribute names another style by path. That element is applied first and
    ''' this element second, so values set here override the referenced ones. The root style is
    ''' stored in m_default before its children are created, so each child sees it through Default.
    ''' </summary>
    Private Sub LoadTheme(ByVal parent As Style, ByVal e As XmlElement)
        Dim tmp As String = e.GetAttribute("name")
        Dim refSel As String

        If String.IsNullOrEmpty("name") Then
            Throw New ArgumentNullException("name")
        End If

        Dim s As New Style(Me, parent, tmp)

        refSel = e.GetAttribute("ref")
        If Not String.IsNullOrEmpty(refSel) Then
            refSel = PrepareRefPath(parent, refSel)
            Dim re As XmlElement = DirectCast(e.OwnerDocument.SelectSingleNode(refSel), XmlElement)
            If re IsNot Nothing Then
                s.InitFromXmlElement(m_ld, re)
            End If
        End If

        s.InitFromXmlElement(m_ld, e)

        ' Only non-root styles are registered; the root is reached through m_default, which
        ' GetStyle also returns for the empty path.
        If parent IsNot Nothing Then
            RegisterStyle(s)
        Else
            m_default = s
        End If

        For Each ce As XmlElement In e.SelectNodes("Style")
            LoadTheme(s, ce)
        Next
    End Sub

    Private Function PrepareRefPath(ByVal parent As Style, ByVal p As String) As String
        Dim sb As New StringBuilder

        If p.StartsWith(PathSeparator) Then
            p = p.Substring(1)
        ElseIf parent IsNot Nothing AndAlso parent.Path.Length > 0 Then
            p = parent.Path.Substring(1) & PathSeparator & p
        End If

        ' tmp = "Theme/Style[@name='Main']/Style[@name='Button']"
        sb.Append("/Theme")
        For Each tmp As String In p.Split(PathSeparator)
            sb.AppendFormat("/Style[@name='{0}']", tmp)
        Next

        Return sb.ToString()
    End Function


    ''' <summary>
    ''' Replaces the font table with the document's Fonts/Font entries. Entries without a name
    ''' attribute are skipped, and the element text of each named entry is passed to RegisterFont.
    ''' </summary>
    Private Sub LoadFonts(ByVal doc As XmlDocument)
        m_fonts = New DblThemeFonts

        For Each ch As XmlElement In doc.DocumentElement.SelectNodes("Fonts/Font")
            Dim name As String = ch.GetAttribute("name")

            If Not String.IsNullOrEmpty(name) Then
                m_fonts.RegisterFont(name, ch.InnerText)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Looks up a style by its full path, such as /Main/Button. Trailing separators are removed
    ''' first, and any unknown path, including the empty one, yields the default style instead of
    ''' Nothing. sel must not be Nothing.
    ''' </summary>
    Public Function GetStyle(ByVal sel As String) As Style
        Dim s As Style = Nothing

        If sel.EndsWith("/") Then sel = sel.TrimEnd(PathSeparator)

        If m_styles.TryGetValue(sel, s) Then Return s
        Return m_default
    End Function

    ''' <summary>
    ''' Resolves sel relative to style s. An empty sel gives the default style, a leading / makes
    ''' sel absolute, and a missing s treats sel as top level; otherwise sel is appended to s.Path.
    ''' For example, s at /Main with sel Button looks up /Main/Button.
    ''' </summary>
    Public Function GetStyle(ByVal s As Style, ByVal sel As String) As Style
        If String.IsNullOrEmpty(sel) Then Return m_default
        If sel.StartsWith("/") Then Return GetStyle(sel)
        If s Is Nothing Then Return GetStyle("/" & sel)

        Return GetStyle(s.Path & "/" & sel)
    End Function

    ''' <summary>
    ''' Adds a style under its path or replaces the one already there. The default style is refused
    ''' because it is kept separately.
    ''' </summary>
    Friend Sub RegisterStyle(ByVal s As Style)
        If s Is Nothing OrElse (s Is m_default) Then
            Throw New ArgumentException("s")
        End If

        m_styles(s.Path) = s
    End Sub


    ''' <summary>
    ''' Orders themes by Name using the current culture's string comparison.
    ''' </summary>
    Public Function CompareTo(ByVal other As DblTheme) As Integer Implements System.IComparable(Of DblTheme).CompareTo
        Return String.Compare(Name, other.Name)
    End Function


    ''' <summary>
    ''' Merges source element se into target te in place. Every attribute except name is copied
    ''' over. Each child element is matched in the target by element name plus its name attribute
    ''' when it has one; matches merge recursively, and unmatched children are imported as copies. A
    ''' source element with no child elements copies its text, so
    ''' &lt;ForeColor&gt;Red&lt;/ForeColor&gt; in the theme replaces the template's ForeColor text.
    ''' </summary>
    Private Sub MergeThemes(ByVal te As XmlElement, ByVal se As XmlElement)
        Dim name, xpath As String
        Dim cnt As Integer

        For Each age As XmlAttribute In se.SelectNodes("@*[name() != 'name']")
            te.SetAttribute(age.Name, age.Value)
        Next

        cnt = 0
        For Each ce As XmlElement In se.SelectNodes("*")
            name = ce.GetAttribute("name")

            If String.IsNullOrEmpty(name) Then
                xpath = ce.Name
            Else
                xpath = String.Format("{0}[@name='{1}']", ce.Name, name)
            End If

            Dim tce As XmlElement

            tce = DirectCast(te.SelectSingleNode(xpath), XmlElement)

            If tce Is Nothing Then
                tce = DirectCast(te.OwnerDocument.ImportNode(ce, True), XmlElement)
                te.AppendChild(tce)
            Else
                MergeThemes(tce, ce)
            End If

            cnt += 1
        Next

        If cnt = 0 Then
            te.InnerText = se.InnerText
        End If
    End Sub


    Public ReadOnly Property Name() As String
        Get
            ' Falls back to Location when the document had no name attribute.
            If String.IsNullOrEmpty(m_name) Then Return Location

            Return m_name
        End Get
    End Property

    Public ReadOnly Property Location() As String
        Get
            ' Empty for a theme built without a loader.
            If m_ld Is Nothing Then Return String.Empty
            Return m_ld.Location
        End Get
    End Property

    Public ReadOnly Property Loader() As DblThemeLoader
        Get
            Return m_ld
        End Get
    End Property

    Public ReadOnly Property Fonts() As DblThemeFonts
        Get
            Return m_fonts
        End Get
    End Property

    Public ReadOnly Property [Default]() As Style
        Get
            Return m_default
        End Get
    End Property

    Public ReadOnly Property DataGridViewStyle() As DblDataGridViewStyle
        Get
            Return m_gridstl
        End Get
    End Property

    Public ReadOnly Property Icons() As DblThemeIcons
        Get
            If m_icons Is Nothing Then
                ' Created on first access from the default style in place at that moment.
                m_icons = New DblThemeIcons([Default])
            End If

            Return m_icons
        End Get
    End Property

    '¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨ SUBS ¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨¨ '

    Public Enum BorderStyle
        ''' <summary>
        ''' A None style makes a Border empty, Dotted draws with a dotted pen and Single with a
        ''' solid one.
        ''' </summary>
        None
        [Single]
        Dotted
    End Enum


    ''' <summary>
    ''' Theme color that is either solid or a two-color linear gradient. IsEmpty depends only on the
    ''' primary color. The second color takes effect only when CreateBrush receives a rectangle with
    ''' nonzero width and height.
    ''' </summary>
    Public Structure Color

        ''' <summary>
        ''' The integers are packed ARGB values, as taken by Color.FromArgb.
        ''' </summary>
        Public Sub New(ByVal argb1 As Integer, ByVal argb2 As Integer, ByVal grmode As Drawing2D.LinearGradientMode)
            Me.New()
            m_color = Drawing.Color.FromArgb(argb1)
            m_color2 = Drawing.Color.FromArgb(argb2)
            m_lgrm = grmode
        End Sub

        Public Sub New(ByVal argb As Integer)
            Me.New()
            m_color = Drawing.Color.FromArgb(argb)
        End Sub

        Public Sub New(ByVal c As Drawing.Color)
            Me.New()
            m_color = c
        End Sub

        Private m_color As Drawing.Color
        Private m_color2 As Drawing.Color
        Private m_lgrm As Drawing2D.LinearGradientMode


        Public Property Color() As Drawing.Color
            Get
                Return m_color
            End Get
            Set(ByVal value As Drawing.Color)
                m_color = value
            End Set
        End Property

        Public Property Color2() As Drawing.Color
            Get
                Return m_color2
            End Get
            Set(ByVal value As Drawing.Color)
                m_color2 = value
            End Set
        End Property


        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return m_color.IsEmpty
            End Get
        End Property

        Public Property LinearGradientMode() As Drawing2D.LinearGradientMode
            Get
                Return m_lgrm
            End Get
            Set(ByVal value As Drawing2D.LinearGradientMode)
                m_lgrm = value
            End Set
        End Property


        ''' <summary>
        ''' Returns Nothing when no primary color is set. When Color2 is set and r has nonzero width
        ''' and height, it returns a gradient brush from Color to Color2; otherwise it returns a
        ''' solid brush. The caller owns the brush and must dispose it.
        ''' </summary>
        Public Function CreateBrush(ByVal r As Rectangle) As Brush
            If m_color.IsEmpty Then Return Nothing

            If Not m_color2.IsEmpty Then
                If r.IsEmpty OrElse (r.Width = 0) OrElse (r.Height = 0) Then
                Else
                    Return New LinearGradientBrush(r, m_color, m_color2, m_lgrm)
                End If
            End If

            Return New SolidBrush(m_color)
        End Function


        ''' <summary>
        ''' Without a rectangle no gradient can be formed, so this yields a solid brush or Nothing.
        ''' </summary>
        Public Function CreateBrush() As Brush
            Return CreateBrush(Rectangle.Empty)
        End Function ' CreateBrush

        Public Function CreatePen() As Drawing.Pen
            Return New Pen(m_color)
        End Function ' CreatePen


        ''' <summary>
        ''' Resets the gradient parts first, so reinitializing a color drops any gradient left by an
        ''' earlier call. Without a color1 attribute, the element text is a single color. Otherwise
        ''' color1, an optional color2 and an optional linearGradientMode are read, with the mode
        ''' defaulting to Horizontal. For example, &lt;BackColor color1="White" color2="Gray"
        ''' linearGradientMode="Vertical"/&gt; gives a vertical gradient from white to gray.
        ''' </summary>
        Friend Sub InitFromXmlElement(ByVal e As XmlElement)
            m_color2 = Drawing.Color.Empty
            m_lgrm = Drawing2D.LinearGradientMode.Horizontal

            If Not e.HasAttribute("color1") Then
                m_color = ConvertFromInvariantString(Of Drawing.Color)(e.InnerText)
                Return
            End If

            m_color = ConvertFromInvariantString(Of Drawing.Color)(e.GetAttribute("color1"))

            If e.HasAttribute("color2") Then
                m_color2 = ConvertFromInvariantString(Of Drawing.Color)(e.GetAttribute("color2"))
            End If

            If e.HasAttribute("linearGradientMode") Then
                m_lgrm = ConvertFromInvariantString(Of Drawing2D.LinearGradientMode)(e.GetAttribute("linearGradientMode"))
            End If
        End Sub

    End Structure

    ''' <summary>
    ''' One border edge with a color, a width and a style. A default Border has width 0 and is
    ''' therefore empty.
    ''' </summary>
    Public Structure Border
        Public Sub New(ByVal color As Drawing.Color)
            Me.New()
            m_color = color
            m_width = 1
            m_style = BorderStyle.Single
        End Sub

        Public Sub New(ByVal argb As Integer)
            Me.New()
            m_color = Drawing.Color.FromArgb(argb)
            m_width = 1
            m_style = BorderStyle.Single
        End Sub

        ''' <summary>
        ''' Reads the color from the color attribute, or else from the element text. Width defaults
        ''' to 1 and style defaults to Single. With neither color source the color stays empty,
        ''' which makes the border empty.
        ''' </summary>
        Public Sub New(ByVal e As XmlElement)
            Me.New()

            Dim tmp As String = e.GetAttribute("color")
            If String.IsNullOrEmpty(tmp) Then
                tmp = e.InnerText
            End If

            If Not String.IsNullOrEmpty(tmp) Then
                m_color = ConvertFromInvariantString(Of Drawing.Color)(tmp)
            End If

            tmp = e.GetAttribute("width")
            If String.IsNullOrEmpty(tmp) Then
                m_width = 1
            Else
                m_width = ConvertFromInvariantString(Of Single)(tmp)
            End If

            tmp = e.GetAttribute("style")
            If String.IsNullOrEmpty(tmp) Then
                m_style = BorderStyle.Single
            Else
                m_style = ConvertFromInvariantString(Of BorderStyle)(tmp)
            End If
        End Sub

        ''' <summary>
        ''' Two borders are equal when their color, width and style all match.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Not TypeOf obj Is Border Then Return False

            Dim br As Border = CType(obj, Border)
            If br.m_color <> m_color OrElse br.m_width <> m_width OrElse br.m_style <> m_style Then Return False

            Return True
        End Function

        Private m_color As Drawing.Color
        Private m_width As Single
        Private m_style As BorderStyle

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                ' Empty when the width is zero or less, no color is set, or the style is None.
                If m_width <= 0 Then Return True
                If m_color.IsEmpty Then Return True
                If m_style = BorderStyle.None Then Return True

                Return False
            End Get
        End Property

        Public ReadOnly Property Color() As Drawing.Color
            Get
                Return m_color
            End Get
        End Property

        Public ReadOnly Property BorderStyle() As BorderStyle
            Get
                Return m_style
            End Get
        End Property

        Public ReadOnly Property Width() As Single
            Get
                Return m_width
            End Get
        End Property


        ''' <summary>
        ''' The caller owns the pen; Dotted borders get a dotted dash style.
        ''' </summary>
        Public Function CreatePen() As Pen
            Dim res As New Pen(m_color, m_width)

            If m_style = prisarex.ui.DblTheme.BorderStyle.Dotted Then
                res.DashStyle = DashStyle.Dot
            End If

            Return res
        End Function
    End Structure


    ''' <summary>
    ''' Four border edges plus a flag telling whether they were last set together through All; the
    ''' flag starts as True.
    ''' </summary>
    Public Class Borders

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Copies the edges and the All flag. Border is a structure, so the copy shares no edge
        ''' values with b.
        ''' </summary>
        Public Sub New(ByVal b As Borders)
            MyBase.New()

            m_left = b.Left
            m_top = b.Top
            m_right = b.Right
            m_bottom = b.Bottom
            m_all = b.m_all
        End Sub


        Private m_all As Boolean = True
        Private m_left As Border
        Private m_top As Border
        Private m_right As Border
        Private m_bottom As Border


        Public Property Left() As Border
            Get
                Return m_left
            End Get
            Set(ByVal value As Border)
                m_left = value
                m_all = False
            End Set
        End Property

        Public Property Top() As Border
            Get
                Return m_top
            End Get
            Set(ByVal value As Border)
                m_top = value
                m_all = False
            End Set
        End Property

        Public Property Right() As Border
            Get
                Return m_right
            End Get
            Set(ByVal value As Border)
                m_right = value
                m_all = False
            End Set
        End Property

        Public Property Bottom() As Border
            Get
                Return m_bottom
            End Get
            Set(ByVal value As Border)
                m_bottom = value
                m_all = False
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the shared edge only while the edges were set together; after any
        ''' single edge is set it returns an empty default Border. The setter writes all four edges
        ''' and sets the flag again.
        ''' </summary>
        Public Property All() As Border
            Get
                If m_all Then Return m_left
                Return Nothing
            End Get
            Set(ByVal value As Border)
                m_all = True
                m_left = value
                m_top = value
                m_right = value
                m_bottom = value
            End Set
        End Property

        ''' <summary>
        ''' While the edges are set together they are all equal, so only the left one is checked.
        ''' Otherwise the borders are empty only when all four edges are empty.
        ''' </summary>
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                If m_all Then Return m_left.IsEmpty

                If Not m_left.IsEmpty OrElse _
                   Not m_top.IsEmpty OrElse _
                   Not m_right.IsEmpty OrElse _
                   Not m_bottom.IsEmpty Then
                    Return False
                End If

                Return True
            End Get
        End Property


        ''' <summary>
        ''' Builds padding from the widths of the non-empty edges, converted with CInt, so an empty
        ''' edge contributes 0 and a width of 1.6 gives 2.
        ''' </summary>
        Public Function GetPadding() As System.Windows.Forms.Padding
            Dim res As System.Windows.Forms.Padding

            res = System.Windows.Forms.Padding.Empty

            If Not m_left.IsEmpty Then
                res.Left = CInt(m_left.Width)
            End If

            If Not m_top.IsEmpty Then
                res.Top = CInt(m_top.Width)
            End If

            If Not m_right.IsEmpty Then
                res.Right = CInt(m_right.Width)
            End If

            If Not m_bottom.IsEmpty Then
                res.Bottom = CInt(m_bottom.Width)
            End If

            Return res
        End Function

        ''' <summary>
        ''' Applies the All child first and then the Left, Top, Right and Bottom children, so
        ''' individual edges override All. For instance, All with width 1 plus Left with width 3
        ''' leaves the left edge at 3 and the others at 1, and clears the All flag. Missing children
        ''' leave their edges unchanged.
        ''' </summary>
        Public Sub InitFromXmlElement(ByVal e As XmlElement)
            Dim te As XmlElement

            te = DirectCast(e.SelectSingleNode("All"), XmlElement)
            If te IsNot Nothing Then
                Me.All = New DblTheme.Border(te)
            End If

            te = DirectCast(e.SelectSingleNode("Left"), XmlElement)
            If te IsNot Nothing Then
                Me.Left = New DblTheme.Border(te)
            End If

            te = DirectCast(e.SelectSingleNode("Top"), XmlElement)
            If te IsNot Nothing Then
                Me.Top = New DblTheme.Border(te)
            End If

            te = DirectCast(e.SelectSingleNode("Right"), XmlElement)
            If te IsNot Nothing Then
                Me.Right = New DblTheme.Border(te)
            End If

            te = DirectCast(e.SelectSingleNode("Bottom"), XmlElement)
            If te IsNot Nothing Then
                Me.Bottom = New DblTheme.Border(te)
            End If
        End Sub

    End Class


    ''' <summary>
    ''' Icon declared in the theme, with an optional declared size, loaded through the theme loader.
    ''' </summary>
    Private Class Icon

        ''' <summary>
        ''' The src attribute names the file; without it, the file is the icon name plus .ico. A
        ''' missing size attribute leaves Size empty.
        ''' </summary>
        Public Sub New(ByVal ld As DblThemeLoader, ByVal e As XmlElement)
            m_name = e.GetAttribute("name")
            If e.HasAttribute("size") Then
                m_size = ConvertFromInvariantString(Of Size)(e.GetAttribute("size"))
            End If

            Dim s As String = e.GetAttribute("src")
            If String.IsNullOrEmpty(s) Then s = m_name & ".ico"
            m_icon = ld.LoadIcon(s)
        End Sub

        ''' <summary>
        ''' Loads name.ico; used when an icon is requested by name but not declared in the style.
        ''' </summary>
        Public Sub New(ByVal ld As DblThemeLoader, ByVal name As String)
            m_name = name
            m_icon = ld.LoadIcon(name & ".ico")
        End Sub


        Private m_name As String
        Private m_size As Size
        Private m_icon As Drawing.Icon

        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Size() As Size
            Get
                Return m_size
            End Get
        End Property

        Public ReadOnly Property Icon() As Drawing.Icon
            Get
                Return m_icon
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A node of the style tree. The font is copied from the nearest ancestor when the style is
    ''' created, while colors are combined from ancestors only when styles are applied recursively.
    ''' Padding, margin and dock are nullable, so values that were never set are not applied to
    ''' controls.
    ''' </summary>
    Public Class Style

        Private m_th As DblTheme
        Private m_parent As Style
        Private m_name As String
        Private m_path As String
        Private m_padding As Padding?
        Private m_margin As Padding?
        Private m_size, m_maxsize As Size
        Private m_dock As DockStyle?
        Private m_font As Drawing.Font
        Private m_foreColor, m_backColor As Color
        Private m_borders As New Borders


        Public Sub New(ByVal th As DblTheme, ByVal parent As Style, ByVal name As String)
            MyBase.New()
            InitStyle(th, parent, name)
        End Sub

        Protected Sub New(ByVal th As DblTheme)
            MyBase.New()
            InitStyle(th, Nothing, String.Empty)
        End Sub


        ''' <summary>
        ''' Walks from the parent up to the root, then to the theme default, and lets SetDefaults
        ''' take the first font it finds, so the nearest ancestor with a font wins. The path is the
        ''' parent's path plus the separator and the name. The root keeps an empty path, so
        ''' top-level styles get paths such as /Main.
        ''' </summary>
        Protected Sub InitStyle(ByVal th As DblTheme, ByVal parent As Style, ByVal name As String)
            m_th = th
            m_parent = parent
            m_name = name

            If th IsNot Nothing Then
                Dim dc As Style = parent

                While dc IsNot Nothing
                    SetDefaults(dc)
                    dc = dc.m_parent
                End While

                dc = th.Default
                If dc IsNot Nothing Then
                    SetDefaults(dc)
                End If
            End If

            If parent Is Nothing Then
                m_path = String.Empty
            Else
                m_path = parent.Path & PathSeparator & m_name
            End If
        End Sub


        Public ReadOnly Property Theme() As DblTheme
            Get
                Return m_th
            End Get
        End Property

        Public ReadOnly Property Parent() As Style
            Get
                Return m_parent
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Path() As String
            Get
                Return m_path
            End Get
        End Property

        Public ReadOnly Property Padding() As Padding
            Get
                ' Returns an empty Padding when unset; check HasPadding to tell an unset value
                ' from a zero one.
                If Not m_padding.HasValue Then Return Nothing
                Return m_padding.Value
            End Get
        End Property

        Public ReadOnly Property HasPadding() As Boolean
            Get
                Return m_padding.HasValue
            End Get
        End Property

        Public ReadOnly Property Margin() As Padding
            Get
                If Not m_margin.HasValue Then Return Nothing
                Return m_margin.Value
            End Get
        End Property

        Public ReadOnly Property HasMargin() As Boolean
            Get
                Return m_margin.HasValue
            End Get
        End Property

        Public ReadOnly Property Dock() As DockStyle
            Get
                ' Returns DockStyle.None when unset; HasDock tells the two apart.
                If Not m_dock.HasValue Then Return Nothing
                Return m_dock.Value
            End Get
        End Property

        Public ReadOnly Property HasDock() As Boolean
            Get
                Return m_dock.HasValue
            End Get
        End Property

        Public ReadOnly Property Size() As Size
            Get
                Return m_size
            End Get
        End Property

        Public ReadOnly Property MaximumSize() As Size
            Get
                Return m_maxsize
            End Get
        End Property

        Public ReadOnly Property Font() As Drawing.Font
            Get
                Return m_font
            End Get
        End Property

        Public ReadOnly Property ForeColor() As Color
            Get
                Return m_foreColor
            End Get
        End Property

        Public ReadOnly Property BackColor() As Color
            Get
                Return m_backColor
            End Get
        End Property

        Public ReadOnly Property CharacterCasing() As CharacterCasing
            Get
                Return m_casing
            End Get
        End Property


        Public ReadOnly Property Borders() As Borders
            Get
                Return m_borders
            End Get
        End Property

        Public ReadOnly Property RoundedCorners() As TRoundedRectangle.RectangleCorners
            Get
                Return m_rndCorners
            End Get
        End Property

        Public ReadOnly Property RoundedRadius() As Integer
            Get
                Return m_rndRadius
            End Get
        End Property


        Public ReadOnly Property HasBorder() As Boolean
            Get
                Return Not m_borders.IsEmpty
            End Get
        End Property

        Public ReadOnly Property IsTransparent() As Boolean
            Get
                ' A style with a border is never transparent; otherwise it is transparent when no
                ' background color is set.
                If HasBorder Then Return False
                Return m_backColor.IsEmpty
            End Get
        End Property

        Public ReadOnly Property IsRounded() As Boolean
            Get
                ' Rounded only when the corners have a nonzero value and the radius is positive.
                If Me.m_rndCorners = Nothing OrElse m_rndRadius <= 0 Then Return False
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Stays Normal when the style has no CharacterCasing element.
        ''' </summary>
        Private m_casing As CharacterCasing = System.Windows.Forms.CharacterCasing.Normal


        Friend Sub SetDefaults(ByVal s As Style)
            ' Fills only a missing font, so calling it up the ancestor chain keeps the first font
            ' found.
            If m_font Is Nothing Then m_font = s.Font
        End Sub

        Public Function GetStyle(ByVal sel As String) As Style
            ' Resolves sel relative to this style's path, in the same way as
            ' DblTheme.GetStyle(Style, String).
            Return m_th.GetStyle(Me, sel)
        End Function


        Private m_rndCorners As TRoundedRectangle.RectangleCorners
        Private m_rndRadius As Integer

        ''' <summary>
        ''' Applies the settings found in element e on top of the current values. Font, colors,
        ''' sizes, casing, borders and rounded corners keep their earlier values when their element
        ''' is missing. Padding, Margin and Dock are instead reset to unset, so values for these
        ''' three taken from a ref element do not survive a second call that lacks them. Icon
        ''' children are added to this style's icon table, and a later icon with the same name
        ''' replaces an earlier one.
        ''' </summary>
        Friend Sub InitFromXmlElement(ByVal ld As DblThemeLoader, ByVal e As XmlElement)
            Dim te As XmlElement
            Dim ico As Icon
            Dim tmp As String

            te = DirectCast(e.SelectSingleNode("Font"), XmlElement)
            If te IsNot Nothing Then
                m_font = m_th.Fonts.GetFontFromXmlElement(te)
            End If


            te = DirectCast(e.SelectSingleNode("CharacterCasing"), XmlElement)
            If te IsNot Nothing Then
                m_casing = DblTheme.ConvertFromInvariantString(Of System.Windows.Forms.CharacterCasing)(te.InnerText)
            End If

            te = DirectCast(e.SelectSingleNode("Font"), XmlElement)
            If te IsNot Nothing Then
                m_font = m_th.Fonts.GetFontFromXmlElement(te)
            End If

            te = DirectCast(e.SelectSingleNode("ForeColor"), XmlElement)
            If te IsNot Nothing Then
                m_foreColor.InitFromXmlElement(te)
            End If

            te = DirectCast(e.SelectSingleNode("BackColor"), XmlElement)
            If te IsNot Nothing Then
                m_backColor.InitFromXmlElement(te)
            End If

            te = DirectCast(e.SelectSingleNode("Size"), XmlElement)
            If te IsNot Nothing Then
                m_size = DblTheme.ConvertFromInvariantString(Of Size)(te.InnerText)
            End If

            te = DirectCast(e.SelectSingleNode("MaximumSize"), XmlElement)
            If te IsNot Nothing Then
                m_maxsize = DblTheme.ConvertFromInvariantString(Of Size)(te.InnerText)
            End If

            te = DirectCast(e.SelectSingleNode("Padding"), XmlElement)
            If te IsNot Nothing Then
                m_padding = ConvertFromInvariantString(Of Padding)(te.InnerText)
            Else
                m_padding = Nothing
            End If

            te = DirectCast(e.SelectSingleNode("Margin"), XmlElement)
            If te IsNot Nothing Then
                m_margin = ConvertFromInvariantString(Of Padding)(te.InnerText)
            Else
                m_margin = Nothing
            End If

            te = DirectCast(e.SelectSingleNode("Dock"), XmlElement)
            If te IsNot Nothing Then
                m_dock = ConvertFromInvariantString(Of DockStyle)(te.InnerText)
            Else
                m_dock = Nothing
            End If

            te = DirectCast(e.SelectSingleNode("Borders"), XmlElement)
            If te IsNot Nothing Then m_borders.InitFromXmlElement(te)

            ' A RoundedRectangle element without corners rounds all corners. Without radius it
            ' sets the radius to 0, which IsRounded treats as not rounded.
            te = DirectCast(e.SelectSingleNode("RoundedRectangle"), XmlElement)
            If te IsNot Nothing Then
                tmp = te.GetAttribute("corners")
                If Not String.IsNullOrEmpty(tmp) Then
                    m_rndCorners = DblTheme.ConvertFromInvariantString(Of TRoundedRectangle.RectangleCorners)(tmp)
                Else
                    m_rndCorners = TRoundedRectangle.RectangleCorners.All
                End If

                tmp = te.GetAttribute("radius")
                If Not String.IsNullOrEmpty(tmp) Then
                    m_rndRadius = DblTheme.ConvertFromInvariantString(Of Integer)(tmp)
                Else
                    m_rndRadius = 0
                End If
            End If

            For Each ce As XmlElement In e.SelectNodes("Icon")
                ico = New Icon(ld, ce)

                If m_icons Is Nothing Then m_icons = New Dictionary(Of String, Icon)(StringComparer.InvariantCultureIgnoreCase)

                m_icons(ico.Name) = ico
            Next
        End Sub


        ' ************************************************************************************************ '

        Private Function GetInheritedStyle() As Style
            ' Builds a temporary style whose font and colors each come from the nearest of this
            ' style and its ancestors that sets them. The font is cleared first because the
            ' constructor has already copied the default style's font, which would otherwise win
            ' over every ancestor.
            Dim tmps As New Style(Me.m_th)
            tmps.m_font = Nothing
            Dim dc As Style = Me

            While dc IsNot Nothing
                If tmps.m_font Is Nothing Then tmps.m_font = dc.m_font
                If tmps.m_foreColor.IsEmpty Then tmps.m_foreColor = dc.m_foreColor
                If tmps.m_backColor.IsEmpty Then tmps.m_backColor = dc.m_backColor

                dc = dc.m_parent
            End While

            Return tmps
        End Function

        ''' <summary>
        ''' Controls that implement IDblSupportsStyle receive the style object itself; other
        ''' controls get its values copied by SetControlStyleBase. With recurse set, the inherited
        ''' font is pushed to all descendants first, and named children then receive their own
        ''' styles, so those styles override the blanket font.
        ''' </summary>
        Public Sub SetControlStyle(ByVal c As Control, ByVal recurse As Boolean)
            If TypeOf c Is IDblSupportsStyle Then
                DirectCast(c, IDblSupportsStyle).Style = Me
            Else
                SetControlStyleBase(c)
            End If

            If recurse Then
                Dim style As Style = GetInheritedStyle()
                ' Descendant fonts are changed only when some style in the chain sets a font.
                If style.Font IsNot Nothing Then
                    ApplyStyleRecursive(style, c)
                End If

                SetChildControlsStyle(c)
            End If
        End Sub


        Public Sub SetControlStyleBase(ByVal c As Control)
            ' Copies only the values the style sets: non-empty colors, a font, padding, margin and
            ' dock when present, and a non-empty maximum size.
            If Not Me.BackColor.IsEmpty Then c.BackColor = Me.BackColor.Color
            If Not Me.ForeColor.IsEmpty Then c.ForeColor = Me.ForeColor.Color
            If Me.Font IsNot Nothing Then c.Font = Me.Font

            If HasPadding Then c.Padding = Me.Padding
            If HasMargin Then c.Margin = Me.Margin

            If HasDock Then c.Dock = Me.Dock
            If Not MaximumSize = Drawing.Size.Empty Then c.MaximumSize = MaximumSize
        End Sub


        ''' <summary>
        ''' For each named child, looks up a style at this style's path plus the child's name. A
        ''' style that is found is applied recursively; otherwise the child's own children are
        ''' searched with the same base path. For example, with this style at /Main, a panel named
        ''' pnl that has no style lets its child btnOk pick up /Main/btnOk. Unnamed children and
        ''' their descendants are skipped.
        ''' </summary>
        Private Sub SetChildControlsStyle(ByVal c As Control)
            For Each cch As Control In c.Controls
                If Not String.IsNullOrEmpty(cch.Name) Then
                    Dim s As Style = GetStyle(cch.Name)
                    If s IsNot m_th.Default Then
                        s.SetControlStyle(cch, True)
                    Else
                        SetChildControlsStyle(cch)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Gives each descendant the inherited font family while keeping the descendant's own font
        ''' style, such as bold, through GetFontVariant. A font is replaced only when its family or
        ''' style differs. Link labels also take the inherited fore color as their link color.
        ''' </summary>
        Private Sub ApplyStyleRecursive(ByVal s As Style, ByVal c As Control)
            For Each ch As Control In c.Controls
                If Not s.Font.FontFamily.Equals(ch.Font.FontFamily) OrElse s.Font.Style <> ch.Font.Style Then
                    ch.Font = m_th.Fonts.GetFontVariant(s.Font, ch.Font.Style)
                End If

                If TypeOf ch Is LinkLabel Then
                    SetLinkLabelStyle(DirectCast(ch, LinkLabel), s)
                End If

                If ch.Controls.Count > 0 Then
                    ApplyStyleRecursive(s, ch)
                End If
            Next
        End Sub


        Private Sub SetLinkLabelStyle(ByVal c As LinkLabel, ByVal s As Style)
            c.LinkColor = s.ForeColor.Color
        End Sub

        ' **************************************************************************************** '

        Public Sub PaintBackground(ByVal g As Graphics, ByVal bounds As Rectangle)
            ' Painting is delegated to DblThemePainter with this style.
            DblThemePainter.PaintBackground(Me, g, bounds)
        End Sub

        '' *********************************************************************************************************** '

        Private m_icons As Dictionary(Of String, Icon)


        ''' <summary>
        ''' Looks up a named icon in this style's table, comparing names without regard to case. On
        ''' a miss it loads name.ico through the theme loader and stores the result even when
        ''' nothing was loaded, so a later call for the same name does not load again. Returns
        ''' Nothing when there is no theme or no loader.
        ''' </summary>
        Private Function GetIconInternal(ByVal name As String) As Icon
            Dim retval As Icon = Nothing

            If m_icons IsNot Nothing AndAlso m_icons.TryGetValue(name, retval) Then
                Return retval
            End If

            If m_th Is Nothing Then Return Nothing
            If m_th.Loader Is Nothing Then Return Nothing

            retval = New Icon(m_th.Loader, name)
            If m_icons Is Nothing Then m_icons = New Dictionary(Of String, Icon)(StringComparer.InvariantCultureIgnoreCase)

            m_icons(name) = retval

            Return retval
        End Function

        ''' <summary>
        ''' Falls back to default when the style has no such icon or the icon could not be loaded.
        ''' </summary>
        Public Function GetIcon(ByVal name As String, ByVal [default] As Drawing.Icon) As Drawing.Icon
            Dim thico As Icon = Nothing
            Dim ico As Drawing.Icon = Nothing

            thico = GetIconInternal(name)
            If thico IsNot Nothing Then ico = thico.Icon
            If ico Is Nothing Then ico = [default]

            Return ico
        End Function

        ''' <summary>
        ''' The size comes from the argument, else from the icon's declared size, else from the
        ''' icon's natural size. For example, an icon declared with size "16, 16" and called with an
        ''' empty size yields a 16 by 16 bitmap. Returns Nothing when neither a themed icon nor a
        ''' default is available.
        ''' </summary>
        Public Function GetIconAsBitmap(ByVal name As String, ByVal [default] As Drawing.Icon, ByVal size As Size) As Bitmap
            Dim thico As Icon = Nothing
            Dim ico As Drawing.Icon = Nothing

            thico = GetIconInternal(name)
            If thico IsNot Nothing Then
                ico = thico.Icon
                If size.IsEmpty Then size = thico.Size
            End If
            If ico Is Nothing Then ico = [default]
            If ico Is Nothing Then Return Nothing

            If size.IsEmpty Then
                Return ico.ToBitmap()
            End If

            ' The resized icon is a temporary copy that is disposed once it has been converted to
            ' a bitmap.
            Using tico As New Drawing.Icon(ico, size)
                Return tico.ToBitmap()
            End Using
        End Function

        Public Function GetIconAsBitmap(ByVal name As String, ByVal [default] As Drawing.Icon) As Bitmap
            ' Uses an empty size, so the declared or natural size applies.
            Return GetIconAsBitmap(name, [default], Drawing.Size.Empty)
        End Function

    End Class


End Class
