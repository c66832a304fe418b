' Turns an argument array into a StringDictionary (keys are case-insensitive) mapping switch names
' to values. A switch starts with /, - or --, and its value follows : or =, or comes from the
' plain arguments after it. For example, {"/out:x.txt", "-v", "file"} gives out="x.txt" and
' v="file".
Imports System.Collections.Specialized
Imports System.Text.RegularExpressions

Public Class TCommandLineArguments
    Inherits StringDictionary

    Private lastName As String = Nothing
    Private trimChars() As Char = {""""c, " "c}
    Public nameValueRegex As New Regex("^([/-]|--){1}(?<name>\w+)([:=])?(?<value>.+)?$")

    Public Sub New(ByVal args() As String)
        For Each s As String In args
            Dim m As Match = nameValueRegex.Match(s)
            If m.Success Then
                lastName = m.Groups("name").Value
                ' Quotes and spaces around the value are trimmed, and a switch that appears again
                ' overwrites the earlier value. Plain arguments before the first switch are
                ' ignored.
                Me(lastName) = m.Groups("value").Value.Trim(trimChars)
            ElseIf Not lastName Is Nothing Then
                ' Each further plain argument replaces the previous value, so "-f a b" ends with
                ' f="b".
                Me(lastName) = s.Trim(trimChars)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the raw command line after the executable. The executable name is wrapped in quotes
    ''' when the command line starts with one, so its length matches; for example, "app.exe" -v x
    ''' with args(0) app.exe gives "-v x".
    ''' </summary>
    Public Shared Function GetCommandLineArgumentsString() As String
        Dim cmdline As String = Environment.CommandLine
        Dim exename As String = Environment.GetCommandLineArgs()(0)
        If cmdline.StartsWith("""") Then exename = """" + exename + """"
        If exename.Length >= cmdline.Length Then Return String.Empty
        Return cmdline.Substring(exename.Length).Trim
    End Function
End Class
