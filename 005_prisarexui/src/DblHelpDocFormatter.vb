Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Text

''' <summary>
''' help files (source) formatting tool. Poor one must ingest long sql querys, 
''' and then convert that in highly formatted html queries. An invonvenience takes place
''' when formats changes. That refactoring required lots of time (phase 1), etc.
''' This class make that task easier. it allow you to apply a formatted fragment to
''' file. The text to modify must appear as {{{mark}}}...{{{/mark}}}
''' </summary>
''' <remarks></remarks>
Public Class DblHelpDocFormatter
    ''' <summary>
    ''' Each file in fragmentsDir becomes a fragment keyed by its name without extension. Keys
    ''' ignore case, so files named alike are overwritten by the last one read. A missing directory
    ''' leaves no fragments, and Format returns its input unchanged.
    ''' </summary>
    Public Sub New(ByVal fragmentsDir As String)
        If Directory.Exists(fragmentsDir) Then
            Dim baseName As String, item As Fragment
            For Each fragmentPath As String In Directory.GetFiles(fragmentsDir)
                baseName = Path.GetFileNameWithoutExtension(fragmentPath)
                item = New Fragment()
                item.fragment = File.ReadAllText(fragmentPath, Encoding.UTF8)
                item.regex = New Regex(String.Format(TmplRegexTmpl, Regex.Escape(baseName)), RegexOptions.Singleline)
                m_fragments(baseName) = item
            Next
        End If
    End Sub

    Public Function Format(ByVal tmpl As String) As String
        Dim item As Fragment, name As String
        For Each name In m_fragments.Keys
            item = m_fragments(name)
            ' The fragment text is a Regex replacement string, so "$" sequences in it are
            ' substitutions.
            tmpl = item.regex.Replace(tmpl, item.fragment)
        Next
        Return tmpl
    End Function

    Public Sub FormatFile(ByVal file As String, ByVal encoding As Encoding)
        Dim s As String
        s = System.IO.File.ReadAllText(file, encoding)
        s = Format(s)
        ' The file is rewritten in place, in the same encoding it was read with.
        System.IO.File.WriteAllText(file, s, encoding)
    End Sub

    Public Sub FormatFile(ByVal file As String)
        FormatFile(file, System.Text.Encoding.Default)
    End Sub

    Private Class Fragment
        Public regex As Regex
        Public fragment As String
    End Class

    Public Const HelpFileName As String = "prisarex.chm"
    Public Const HelpTocicFormatString As String = "views/{0}.html"

    ''' <summary>
    ''' Doubled braces are String.Format escapes. For "note" the pattern matches {{{note}}} or
    ''' {{{note any text}}}, and the whole mark is replaced. Singleline lets the text span lines.
    ''' </summary>
    Private Const TmplRegexTmpl As String = "\{{\{{\{{{0}(?<content>\s+?.*?)?\}}\}}\}}"
    Private m_fragments As New Dictionary(Of String, Fragment)(StringComparer.InvariantCultureIgnoreCase)
End Class
