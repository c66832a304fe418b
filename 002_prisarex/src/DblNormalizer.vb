' Turns text into a form for comparison and into word tokens for the matcher. The constructor
' builds a 65536-entry table that maps each UTF-16 code unit to a lowercase, accent-folded
' character and flags separators. NormalizeText uses that table to drop separators and join the
' remaining runs with single spaces. Tokenize splits text into words, replaces known words from
' the token dictionary, and sets stop words and short non-digit words aside. GetString combines
' both steps into a DblMatcherString. Every NormalizeText call on one instance writes into the
' same m_normch buffer.
Imports System.Text.RegularExpressions
Imports trig

Public Class DblNormalizer

	Private Structure NChar
		Dim c As Char
		Dim ws As Boolean
	End Structure

	''' <summary>
	''' One entry of the token file: a text, an optional abbreviation and alternate spellings, all
	''' keyed to the same value by Index.
	''' </summary>
	Private Class Token
		'
		Private m_text As String
		Private m_abrv As String
		Private m_matches As List(Of String)
		'
		Public Shared Function Create(e As Xml.XmlElement) As Token
			'
			Dim s As String = e.GetAttribute("text")
			' An element without text yields Nothing, which InitTokenizer skips.
			If String.IsNullOrEmpty(s) Then Return Nothing
			Dim t As New Token()
			t.m_text = s
			t.m_abrv = e.GetAttribute("abrv")
			t.m_matches = New List(Of String)()
			Dim x As Xml.XmlElement
			For Each x In e.SelectNodes("Match")
				s = x.GetAttribute("text")
				If Not String.IsNullOrEmpty(s) Then
					t.m_matches.Add(s)
				End If
			Next
			Return t
		End Function
		'
		Private Sub New()
		End Sub
		'
		Public ReadOnly Property Text As String
			Get
				Return m_text
			End Get
		End Property
		'
		Public ReadOnly Property Abrv As String
			Get
				Return m_abrv
			End Get
		End Property
		'
		Public Sub Index(Of TValue)(d As Dictionary(Of String, TValue), value As TValue)
			' Plain assignment, so a key shared by two entries keeps the later entry. With the
			' case-insensitive dictionaries, "Rue" and "RUE" are the same key.
			d(m_text) = value
			If Not String.IsNullOrEmpty(m_abrv) Then d(m_abrv) = value
			For Each s As String In m_matches
				d(s) = value
			Next
		End Sub
		'
	End Class

	''' <summary>
	''' Indexed directly by AscW of a character, so it covers every UTF-16 code unit.
	''' </summary>
	Private m_chars() As NChar
	Private m_prj As DblProjet
	''' <summary>
	''' Output buffer reused across NormalizeText calls; it starts at 100 chars, doubles when full
	''' and never shrinks.
	''' </summary>
	Private m_normch() As Char

	''' <summary>
	''' Matches a whole word of one or two characters with no digit, such as "de" or "a", but not
	''' "12" or "a1".
	''' </summary>
	Private Shared TkFilterRegex As New Regex("^\D{1,2}$")
	Private m_tkflt As Regex
	Private m_tkstop As New Dictionary(Of String, DBNull)(StringComparer.CurrentCultureIgnoreCase)
	Private m_tkrepl As New Dictionary(Of String, Token)(StringComparer.CurrentCultureIgnoreCase)
	''' <summary>
	''' Call counters, exposed through StNormalizeCount and StTokenizeCount.
	''' </summary>
	Private m_stNorm As Long, m_stToken As Long

	Sub New(prj As DblProjet, canRemove As Boolean)

		ReDim m_normch(99)
		' Fills the table from 65535 down to 0, so every slot is set before NormalizeText reads
		' it.
		Dim c As Char, i As Integer = 65535
		ReDim m_chars(i)
		Do While i >= 0
			c = Char.ToLower(ChrW(i))
			Dim ws As Boolean = False
			Select Case c
				Case "é"c, "è"c, "ê"c, "œ"c : c = "e"c
				Case "à"c, "ä"c, "â"c, "å"c, "ã"c : c = "a"c
				Case "î"c, "ï"c, "ì"c, "í"c : c = "i"c
				Case "ô"c, "ö"c, "ò"c, "ó"c, "õ"c, "ø"c : c = "o"c
				Case "ü"c, "ù"c, "ú"c, "û"c : c = "u"c
				Case "ç"c : c = "c"c
				' Common punctuation counts as a separator, like a space.
				Case "-"c, "_"c, ","c, ";"c, "."c, "/"c, "\"c, ":"c, """"c : ws = True
				Case " "c : ws = True
				Case Else : ws = Char.IsWhiteSpace(c) ' pour les autres
			End Select
			With m_chars(i)
				.c = c
				.ws = ws
			End With
			i -= 1
		Loop

		m_prj = prj
		InitTokenizer(canRemove)

	End Sub

	Private Sub InitTokenizer(canRemove As Boolean)

		' canRemove enables both the short-word filter and the Remove list; without it, words are
		' only replaced, never excluded.
		If canRemove Then
			m_tkflt = TkFilterRegex
		Else
			m_tkflt = Nothing
		End If
		m_tkstop.Clear()
		m_tkrepl.Clear()

		Try
			Dim xd As New Xml.XmlDocument()
			Dim e As Xml.XmlElement, s As String
			Dim p As String = IO.Path.Combine(m_prj.Ctrl.UserDir, "DblTokens.xml")
			If IO.File.Exists(p) Then
				xd.Load(p)
			Else
				' Falls back to the token list embedded in the assembly when the user directory
				' has no DblTokens.xml.
				Using rs As IO.Stream = Me.GetType().Assembly.GetManifestResourceStream("prisarex.DblNormalizerTokens.xml")
					xd.Load(rs)
				End Using
			End If

			Dim t As Token
			For Each e In xd.DocumentElement.SelectNodes("Token")
				t = Token.Create(e)
				If t IsNot Nothing Then t.Index(m_tkrepl, t)
			Next

			If canRemove Then
				For Each e In xd.DocumentElement.SelectNodes("Remove")
					s = e.GetAttribute("text")
					If Not String.IsNullOrEmpty(s) Then
						m_tkstop(s) = DBNull.Value
						t = Nothing
						' When a removed word is also a known token, its text, abbreviation and
						' every match become stop words too.
						If m_tkrepl.TryGetValue(s, t) Then t.Index(m_tkstop, DBNull.Value)
					End If
				Next
			End If

		Catch ex As Exception
			' A load failure is only logged, so the dictionaries stay empty or partly filled and
			' Tokenize then excludes or replaces less.
			TLog.LogWrite(ex)
		End Try

	End Sub

	Public Function NormalizeText(t As String) As String

		Dim i As Integer, ws As Boolean

		' Counted before the empty check, so null and empty calls are counted as well.
		m_stNorm += 1

		If String.IsNullOrEmpty(t) Then Return t
		' espace supprimés, caractères normalisés.
		Dim iw As Integer = 0, lw As Integer = m_normch.Length, addw As Integer
		' lastws starts True so leading separators add no space. lastill records that a separator
		' was seen since the last kept character.
		Dim lastws As Boolean = True, lastill As Boolean = False
		For Each c As Char In t
			i = AscW(c)
			With m_chars(i)
				If .ws Then
					lastill = True
				Else
					' A space is added only between two kept characters, so trailing separators
					' vanish. For example, " Rue-de  l'Église." gives "rue de l'eglise".
					addw = If(lastill AndAlso Not lastws, 1, 0)
					' s'assurer que tailleTableau > increment + index:char
					If lw <= iw + addw Then
						lw *= 2
						ReDim Preserve m_normch(lw - 1)
					End If
					If addw = 1 Then
						m_normch(iw) = " "c
						iw += 1
					End If
					m_normch(iw) = .c
					iw += 1
					lastws = False
					lastill = False
				End If
			End With
		Next
		Return New String(m_normch, 0, iw)

	End Function

	Public Sub Tokenize(text As String, ByRef tokens() As String, ByRef excltokens() As String)

		Dim t() As String

		Dim tk As Token = Nothing
		Dim f As Boolean

		m_stToken += 1
		tokens = Nothing : excltokens = Nothing
		t = text.Split(" "c, "."c, "/"c, "\"c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf)
		' Text with no separator yields no tokens at all; both outputs stay Nothing.
		If t.Length <= 1 Then Return
		'
		Dim l_mt As New List(Of String)
		Dim l_umt As List(Of String) = Nothing
		'
		For Each s As String In t
			' Checks run in order: short-word filter, then stop list, then replacement. The first
			' match decides.
			If m_tkflt IsNot Nothing AndAlso m_tkflt.Match(s).Success Then
				f = True
			ElseIf m_tkstop.ContainsKey(s) Then
				f = True
			ElseIf m_tkrepl.TryGetValue(s, tk) Then
				' A known word is replaced by its abbreviation, or by its text when it has none.
				s = If(String.IsNullOrEmpty(tk.Abrv), tk.Text, tk.Abrv)
				f = False
			Else
				f = False
			End If
			If f Then
				If l_umt Is Nothing Then l_umt = New List(Of String)()
				l_umt.Add(s)
			Else
				l_mt.Add(s)
			End If
		Next
		'
		If l_mt.Count = 0 AndAlso l_umt IsNot Nothing Then
			tokens = l_umt.ToArray()
		Else
			tokens = l_mt.ToArray()
			If l_umt IsNot Nothing Then excltokens = l_umt.ToArray()
		End If
		Return

	End Sub

	''' <summary>
	''' s is the original text and n its normalized form; only n is tokenized.
	''' </summary>
	Public Function GetString(s As String, n As String, tokenize As Boolean) As DblMatcherString

		Dim mtk() As String = Nothing, umtk() As String = Nothing
		If tokenize Then
			Me.Tokenize(n, mtk, umtk)
		End If
		Return New DblMatcherString(s, n, mtk, umtk)

	End Function

	Public Function GetString(s As String, tokenize As Boolean) As DblMatcherString

		Return Me.GetString(s, Me.NormalizeText(s), tokenize)

	End Function

	Public ReadOnly Property StNormalizeCount As Long
		Get
			Return m_stNorm
		End Get
	End Property

	Public ReadOnly Property StTokenizeCount As Long
		Get
			Return m_stToken
		End Get
	End Property

End Class
