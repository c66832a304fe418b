' Splits help text into runs for labels: plain text, bold runs written as *text*, and \* for a
' literal star. Parse walks the regex matches in order and emits the plain text that lies between
' them. Each Item trims its own trailing whitespace and turns it into a count of line breaks.
Imports System.Text.RegularExpressions
Imports System.Drawing
Imports System.Collections.Generic


Public Class DblIndigentTextParser
    Public Structure Item
        Sub New(ByVal text As String, ByVal style As FontStyle)
            Me.text = text
            Me.style = style
            InitLineBreaks()
        End Sub
        '/sub

        Sub New(ByVal text As String)
            Me.New(text, FontStyle.Regular)
        End Sub
        '/sub

        Public text As String, style As FontStyle, brCount As Integer

        Private Sub InitLineBreaks()
            ' Trailing whitespace is always cut from text. brCount counts the CR-LF pairs in it,
            ' so "ab\r\n\r\n" gives 2 and a lone trailing space gives 0.
            Dim match As Match = WsSuffixRegex.Match(text)
            If match.Success Then
                Dim value As String = match.Value
                text = text.Substring(0, match.Index)
                brCount = value.Split(New [String]() {vbCrLf}, StringSplitOptions.None).Length - 1
            Else
                brCount = 0
            End If
        End Sub
        '/sub
    End Structure
    '/struct

    Public Shared Function Parse(ByVal text As String) As List(Of Item)
        Dim lst As New List(Of Item)()
        If [String].IsNullOrEmpty(text) Then
            Return lst
        End If

        Dim lastIndex As Integer = 0, m As Match = TextRegex.Match(text)
        While True
            If Not m.Success Then
                ' This also runs after the last match, so the list always ends with a plain item,
                ' which is empty when the text ends on a match.
                AddItem(lst, text.Substring(lastIndex), FontStyle.Regular)
                Exit While
            Else
                If m.Success AndAlso lastIndex < m.Index Then
                    AddItem(lst, text.Substring(lastIndex, m.Index - lastIndex), FontStyle.Regular)
                End If
                If m.Groups("t").Success Then
                    ' The whitespace after the closing star is kept so the bold item can count its
                    ' line breaks. For example, "*Note*\r\nx" gives bold "Note" with brCount 1,
                    ' then plain "x".
                    AddItem(lst, m.Groups("t").Value & m.Groups("ws").Value, FontStyle.Bold)
                Else
                    ' Only the escaped "\*" alternative leaves group t unmatched.
                    AddItem(lst, "*", FontStyle.Regular)
                End If
                lastIndex = m.Index + m.Length
                m = m.NextMatch()
            End If
        End While

        Return lst
    End Function

    Private Shared Sub AddItem(ByVal rlst As List(Of Item), ByVal text As String, ByVal style As FontStyle)
        rlst.Add(New Item(text, style))
    End Sub

    ''' <summary>
    ''' The bold body needs at least two characters, and its last one may not be a backslash, so a
    ''' star preceded by "\" never closes the run.
    ''' </summary>
    Private Shared TextRegex As Regex = New Regex("\\\*|\*(?<t>.+?[^\\])\*(?<ws>\s*)")
    Private Shared WsSuffixRegex As Regex = New Regex("\s+$")
End Class
