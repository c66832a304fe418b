Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' French text helpers: lowercase and strip accents, optionally fold punctuation into spaces, and
''' build a phonetic key from that.
''' </summary>
Public Class TText

  ' -----------------------
  ' Remove accents 
  ' -----------------------
  Private Shared ReadOnly NonSpace_fr As New Dictionary(Of Char, Char)

  ''' <summary>
  ''' Only lowercase accented letters are listed; FormatText lowercases before the lookup. Letters
  ''' not listed pass through unchanged.
  ''' </summary>
  Shared Sub New()
    Dim c As Dictionary(Of Char, Char) = NonSpace_fr
    c.Add("é"c, "e"c)
    c.Add("è"c, "e"c)
    c.Add("ê"c, "e"c)
    c.Add("œ"c, "e"c)
    c.Add("à"c, "a"c)
    c.Add("ä"c, "a"c)
    c.Add("â"c, "a"c)
    c.Add("å"c, "a"c)
    c.Add("ã"c, "a"c)
    c.Add("î"c, "i"c)
    c.Add("ï"c, "i"c)
    c.Add("ì"c, "i"c)
    c.Add("í"c, "i"c)
    c.Add("ô"c, "o"c)
    c.Add("ö"c, "o"c)
    c.Add("ò"c, "o"c)
    c.Add("ó"c, "o"c)
    c.Add("õ"c, "o"c)
    c.Add("ø"c, "o"c)
    c.Add("ü"c, "u"c)
    c.Add("ù"c, "u"c)
    c.Add("ú"c, "u"c)
    c.Add("û"c, "u"c)
    c.Add("ç"c, "c"c)
  End Sub

  Private Shared Function FormatText(ByVal source As String, ByVal cf As Boolean) As String

    ' quick return for empty strings 
    Dim result As New StringBuilder
    ' Nothing or "" is returned as is, so callers may get Nothing back.
    If Len(source) = 0 Then Return source

    ' --- remove leading/trailing spaces,convert to superlower 
    source = source.Trim.ToLower
    Dim ch As Char
    Dim c As Char
    Dim i As Integer
    Dim spaceCount As Integer = 0
    Dim must_be_space As Boolean

    ' In lookup mode, commas, hyphens, periods, semicolons and whitespace runs collapse to one
    ' space. For example, "Saint-Éloi, Paris" becomes "saint eloi paris". Without it, whitespace
    ' is copied unchanged.
    While (i < source.Length)
      ch = source(i)
      must_be_space = False

      ' --- add < 1 space in place of spaces / punctuation if CleanupForLookup 
      If (cf) Then
        Select Case ch
          Case ","c, "-"c, "."c, ";"c
            must_be_space = True
          Case Else
            must_be_space = Char.IsWhiteSpace(ch)
        End Select
      End If

      ' --- spaces 
      If must_be_space Then
        ' Only the first separator of a run emits a space. Trim ran before, so trailing
        ' punctuation still leaves one space: "paris." gives "paris ".
        If (spaceCount = 0) Then result.Append(" "c)
        spaceCount += 1
      Else

        ' --- other chars 
        spaceCount = 0
        ' --- Replace accents 
        If Not NonSpace_fr.TryGetValue(ch, c) Then
          c = ch
        End If
        result.Append(c)
      End If

      i = i + 1
    End While

    Return result.ToString()
  End Function

  ' --- Put raw text in lowercase, remove accents and punctuation 
  Public Shared Function PrepareLookupText_fr(ByVal source As String) As String
    Return FormatText(source, True)
  End Function

  ' --- Put raw text in lowercase and remove accents 
  Public Shared Function RemoveAccents_fr(ByVal source As String) As String
    Return FormatText(source, False)
  End Function

  ' --- pattern to match repeated. Compiled et shared for efficiency 
  Private Shared Soundex2 As Regex = New Regex("(.)\1")

  ' --- list of (single) simple replacements 
  Private Shared Soundex1(,) As String = {{"GUI", "KI"}, {"GUE", "KE"}, {"GA", "KA"}, {"GO", "KO"}, {"GU", "KU"}, {"SC", "SK"}, {"CA", "KA"}, {"CO", "KO"}, {"CU", "KU"}, {"QU", "K"}, {"Q", "K"}, {"CC", "K"}, {"CK", "K"}, {"G", "J"}, {"ST", "T"}, {"PH", "F"}}

  ' --- list of regexp replacements 
  Private Structure ReplacePattern
    Public rexp As Regex
    Public replacement As String
    Public Sub New(ByVal _rexp As Regex, ByVal _replacement As String)
      rexp = _rexp
      replacement = _replacement
    End Sub

    ' --- we create the regexps when building the array 
    Public Sub New(ByVal _pattern As String, ByVal _replacement As String)
      rexp = New Regex(_pattern, RegexOptions.Compiled)
      replacement = _replacement
    End Sub
  End Structure

  ' --- regexp replacements 
  Private Shared Soundex3() As ReplacePattern = New ReplacePattern() {New ReplacePattern("E?(AU)", "O"), New ReplacePattern("([EA])?[UI]([NM])([^EAIOUY]|$)", "1$3"), New ReplacePattern("[AE]O?[NM]([^AEIOUY]|$)", "A$1"), New ReplacePattern("[EA][IY]([NM]?[^NM]|$)", "E$1"), New ReplacePattern("(^|[^OEUIA])(OEU|OE|EU)([^OEUIA]|$)", "$1E$3"), New ReplacePattern("OI", "O"), New ReplacePattern("(ILLE?|I)", "Y"), New ReplacePattern("O(U|W)", "U"), New ReplacePattern("O[NM]($|[^EAOUIY])", "O$1"), New ReplacePattern("(SC|S|C)H", "9"), _
   New ReplacePattern("([^AEIOUY1])[^AEIOUYLKTP]([UAO])([^AEIOUY])", "$1$2$3"), New ReplacePattern("([^AEIOUY]|^)([AUO])[^AEIOUYLKTP]([^AEIOUY1])", "$1$2$3"), New ReplacePattern("^KN", "N"), New ReplacePattern("^PF", "F"), New ReplacePattern("C([^AEIOUY]|$)", "K$1"), New ReplacePattern("C", "S"), New ReplacePattern("Z$", "SE"), New ReplacePattern("(?<!^)Z+", "S"), New ReplacePattern("ER$", "E"), New ReplacePattern("H", ""), _
   New ReplacePattern("W", "V")}

  ' CREATION : 08-DEC-2003
  ' DESC     : beta version of phonetic encoding for fr. language 

  ' --- final regexps 
  Private Shared Soundex4 As New Regex("L?[TDSX]$")
  Private Shared Soundex5 As New Regex("(?!^)Y([^AEOU]|$)")
  ''' <summary>
  ''' Removes every E and A except at position 0; for example, "ANA" gives "AN".
  ''' </summary>
  Private Shared Soundex6 As New Regex("(?!^)[EA]")

  ' --- phonetic coding 
  Public Shared Function Soundex_fr(ByVal source As String) As String

    Dim result As String
    Dim i As Int32
    Dim rp As ReplacePattern
    result = NStr(PrepareLookupText_fr(source)).ToUpper

    ' Keys of zero or one character skip encoding.
    If result.Length <= 1 Then Return result

    ' --- do single replacements 
    For i = 0 To Soundex1.GetUpperBound(0)
      ' Entries apply in array order over the whole string. Longer entries such as GUI and GUE
      ' must stay ahead of GU and G, which would otherwise consume them.
      result = result.Replace(Soundex1(i, 0), Soundex1(i, 1))
    Next i

    ' --- remove doubles 
    result = Soundex2.Replace(result, "$1")

    ' --- do rexp replacements 
    For Each rp In Soundex3
      ' Runs after doubles are collapsed. Soundex2 halves pairs only, so "SSS" becomes "SS".
      result = rp.rexp.Replace(result, rp.replacement)
    Next rp

    ' --- remove end of word 
    result = Soundex4.Replace(result, "")
    ' Soundex4 has already stripped a final T, D, S or X, with any L before it. This step drops a
    ' non-initial Y before anything but A, E, O, U, or at the end.
    result = Soundex5.Replace(result, "$1")

    ' --- remove all vowels 
    result = Soundex6.Replace(result, "")

    ' --- done 
    Return result
  End Function

End Class
