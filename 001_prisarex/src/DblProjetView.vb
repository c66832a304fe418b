' Shows the current project's data files as item controls stacked inside plist, reusing existing
' items for files that are still present, and draws a separator under each item. The list is
' rebuilt on initialization and whenever an item raises its file-deleted event. Accepting opens
' the file loader view as the sole view.
Partial Public Class DblProjetView
    Inherits ui.DblView

    Private m_fclst As New List(Of DblProjetViewItem)
    Private m_istl As ui.DblTheme.Style

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        m_istl = ui.DblTheme.Current.GetStyle("/ProjetView/Item")

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Rebuilds m_fclst in the order of m_prj.Fichiers: items whose file is gone are removed and
    ''' disposed, surviving items are found again through the dictionary keyed by file, and each new
    ''' file gets a new item with its deletion handler attached.
    ''' </summary>
    Private Overloads Sub DblActualiserListe()
        Dim fi As DblDatafile
        Dim di As New Dictionary(Of DblDatafile, DblProjetViewItem)
        Dim l As New List(Of DblProjetViewItem)
        Dim c As DblProjetViewItem
        For Each c In m_fclst
            If m_prj.Fichiers.IndexOf(c.DblFile) < 0 Then
                l.Add(c)
            Else
                di(c.DblFile) = c
            End If
        Next
        For Each c In l
            m_fclst.Remove(c)
            plist.Controls.Remove(c)
            c.Dispose()
        Next
        l.Clear()
        For Each fi In m_prj.Fichiers
            If di.ContainsKey(fi) Then
                l.Add(di(fi))
            Else
                c = New DblProjetViewItem
                ' New items stay hidden until the layout loop below has positioned them.
                c.Visible = False
                plist.Controls.Add(c)
                c.DblInitialiser(fi)
                AddHandler c.DblFichierSupprimé, AddressOf DblHandleFileDeleted
                l.Add(c)
            End If
        Next
        m_fclst = l
        ' Stacks items with a 1-pixel gap, e.g. two items of height 40 get tops 0 and 41; only X,
        ' Y and Width are set, so each item keeps its own height.
        Dim y As Integer = 0
        For Each c In m_fclst
            c.SetBounds(0, y, plist.Width, 0, BoundsSpecified.X Or BoundsSpecified.Y Or BoundsSpecified.Width)
            c.Visible = True
            y += c.Height + 1
        Next
        Me.Refresh()
    End Sub

    Protected Overloads Overrides Function DblInitialiserInterne() As Boolean
        DblActualiserListe()
        Return True
    End Function

    Protected Overloads Overrides Function DblAcceptInternal() As Boolean
        Dim d As New ui.DblViewDescr(GetType(DblFileLoaderView), Nothing)
        DblOpenView(d, ui.DblViewOpenMode.ExclusiveSoleView)
        Return True
    End Function
    Private Sub DblHandleFileDeleted(ByVal sender As Object, ByVal e As EventArgs)
        DblActualiserListe()
    End Sub

    Private Sub plist_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles plist.Paint
        MyBase.OnPaint(e)
        Dim i As DblProjetViewItem
        Dim rc As System.Drawing.Rectangle = plist.DisplayRectangle
        Dim y As Integer
        ' Each line is drawn at an item's Bottom, which falls in the 1-pixel gap left by the
        ' layout loop.
        Using p As Pen = m_istl.Borders.Bottom.CreatePen
            For Each i In m_fclst
                y = i.Bottom
                e.Graphics.DrawLine(p, rc.X, y, rc.Right, y)
            Next
        End Using
    End Sub
End Class
