Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Xml

''' <summary>
''' Resolves theme files against a base that is either a directory or a resource name prefix.
''' Anything not found is looked up in the parent loader chain.
''' </summary>
Public Class DblThemeLoader

    Public Const ResPrefix As String = "res:"
    Public Const ThemeFile As String = "theme.xml"
    Public Const ThemeFileNs As String = ".theme.xml"
    Private m_base As String ' eg "c:\abc\"
    Private m_res As Boolean 'true if this is an assembly resource
    Private m_resasm As Assembly
    Private m_parent As DblThemeLoader

    Public Sub New(ByVal path As String)

        ' Strips the ".theme.xml" length, then trailing dots and separators. E.g.
        ' "c:\abc\theme.xml" becomes "c:\abc", and "res:my.theme.theme.xml" becomes
        ' "res:my.theme".
        If path.EndsWith(ThemeFile, StringComparison.InvariantCultureIgnoreCase) Then
            path = path.Substring(0, path.Length - ThemeFileNs.Length)
            path = path.TrimEnd("."c, IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar)
        End If

        If path.StartsWith(ResPrefix, StringComparison.InvariantCultureIgnoreCase) Then
            m_base = path.Substring(ResPrefix.Length)
            m_res = True
        Else
            m_base = path
            m_res = False
        End If

    End Sub

    ''' <summary>
    ''' base is a resource name prefix inside resasm, without the "res:" prefix.
    ''' </summary>
    Public Sub New(ByVal resasm As Assembly, ByVal base As String)
        m_base = base
        m_res = True
        m_resasm = resasm
    End Sub

    ''' <summary>
    ''' Rooted and "res:" paths stand alone; relative ones resolve next to this theme. Replaces any
    ''' earlier parent and returns the new one.
    ''' </summary>
    Friend Function SetParent(ByVal path As String) As DblThemeLoader

        Dim p As String
        If path.StartsWith(ResPrefix, StringComparison.InvariantCultureIgnoreCase) Then

            ' explicit parent is a resource, so we don't care what kind of child
            ' is calling for it
            m_parent = New DblThemeLoader(path)

        ElseIf IO.Path.IsPathRooted(path) Then

            ' explicit parent is a path, so we don't care what kind of child
            ' is calling for it
            m_parent = New DblThemeLoader(path)

        Else


            ' explicit parent is relative, so we care what kind of child
            ' that's resources vs files, so we take a different approach now
            If m_res Then

                ' the parent is going to be relative to a DIRECTORY
                ' must split the directory off of our path
                p = ResContainerRegex.Match(m_base).Groups(1).Value

                ' now - may the sweet lord forgive me for the sins I'm about
                ' to commit - convert the file name to a directory
                path = path.Replace("\"c, "."c)

                ' also - somebody might use the alternate dir separator
                path = path.Replace("/"c, "."c)

                ' The parent keeps m_resasm; when that is Nothing, the parent also reads through
                ' TResourceReader.
                m_parent = New DblThemeLoader(m_resasm, p & "." & path.Replace("\"c, "."c))

            Else

                ' the parent is going to be the same DIRECTORY path as our path
                p = IO.Path.GetDirectoryName(m_base)
                path = IO.Path.Combine(p, path)

                m_parent = New DblThemeLoader(path)

            End If

        End If

        Return m_parent
    End Function

    Public ReadOnly Property Location() As String
        Get
            Return If(m_res, ResPrefix & m_base & ThemeFileNs, IO.Path.Combine(m_base, ThemeFile))
        End Get
    End Property


    ''' <summary>
    ''' Order: an explicit "res:" id, then a rooted path, then relative to this base, then the
    ''' parent. Returns Nothing when nothing matches; the caller owns and disposes the stream.
    ''' </summary>
    Friend Function OpenStream(ByVal id As String) As Stream

        Dim rv As Stream = Nothing
        Dim resid As String = Nothing
        Dim fsid As String = Nothing

        If id.StartsWith(ResPrefix, StringComparison.InvariantCultureIgnoreCase) Then

            ' id might be explicitly marked as a resource
            resid = id.Substring(ResPrefix.Length)

        ElseIf Path.IsPathRooted(id) Then

            ' id might be explicitly marked as a file system path
            fsid = id

        ElseIf m_res Then

            ' id might be relative resource ... make full id
            resid = m_base & "." & id

        Else

            ' id might be relative file system ... make full path
            fsid = Path.Combine(m_base, id)

        End If

        If resid IsNot Nothing Then

            ' Manifest resource names are matched case-sensitively, so embedded theme resources
            ' must be named in lower case.
            resid = resid.ToLower

            ' do resource
            If m_resasm IsNot Nothing Then
                rv = m_resasm.GetManifestResourceStream(resid)
            Else
                rv = trig.TResourceReader.OpenResourceStream(resid)
            End If

            If rv Is Nothing AndAlso m_parent IsNot Nothing Then
                ' The parent gets the original id, so a relative id resolves against the parent's
                ' own base.
                rv = m_parent.OpenStream(id)
            End If

        ElseIf File.Exists(fsid) Then

            ' use fsid
            rv = File.OpenRead(fsid)

        ElseIf m_parent IsNot Nothing Then

            rv = m_parent.OpenStream(id)

        End If

        ' don't throw an ex if we didn't find the resource.
        ' instead, we just return nothing.
        Return rv

    End Function


    Private Shared ResContainerRegex As New Regex("^(.+)\.[^\.]+$")

    ''' <summary>
    ''' Failures are logged and yield Nothing instead of throwing. A Nothing XmlResolver keeps
    ''' external DTDs and entities from being fetched.
    ''' </summary>
    Friend Function LoadThemeDoc() As XmlDocument

        Dim s As Stream = Nothing
        Try
            s = OpenStream(ThemeFile)
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.Load(s)
            Return doc
        Catch ex As Exception
            trig.TLog.LogWrite(ex)
        Finally
            If s IsNot Nothing Then s.Dispose()
        End Try

        Return Nothing

    End Function

    Public Function LoadIcon(ByVal src As String) As Icon

        If String.IsNullOrEmpty(src) Then Return Nothing
        Dim s As Stream = Nothing
        Try

            s = Me.OpenStream(src)

            If s IsNot Nothing Then
                Return New Icon(s)
            End If

        Catch ex As Exception
            trig.TLog.LogWrite(ex)
        Finally
            If s IsNot Nothing Then s.Dispose()
        End Try

        Return Nothing

    End Function

End Class
