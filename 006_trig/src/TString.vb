' Collects shared string helpers: splitting on whitespace or separator chars with optional
' quoting, digit checks, line prefixing and splitting, numeric-reference and percent encoding with
' matching decoders, name=value and %variable% parsing, template formatting of data records and
' dictionaries, plus random strings, list lookup, address-format checks and symmetric encryption
' to Base64. Most overloads only fill in defaults and forward to one worker, so behaviour changes
' belong in that worker. Precompiled shared regexes are read by several methods and carry no
' per-call state. UrlDecode can chain into XmlDecode, and FormatDataRecord and FormatDictionary
' both end in FormatDataInternal.
Imports System.Text.RegularExpressions
Imports System.Collections.Specialized
Imports System.Text

''' <summary>
''' All members are Shared; the class keeps no instance state.
''' </summary>
Public Class TString

	''' <summary>
	''' Transformations for use with the SplitToCollection method.
	''' </summary>
	<Flags()> _
	Public Enum SplitTransform As Integer
		''' <summary>
		''' The substrings should be trimmed of whitespace.
		''' </summary>
		Trim = 1
		''' <summary>
		''' The substrings should be converted to lowercase.
		''' </summary>
		Lower = 2
		''' <summary>
		''' The substrings should be converted to uppercase.
		''' </summary>
		Upper = 4
	End Enum

	''' <summary>
	''' The three alternatives are tried in order: name="value" (value runs up to the next quote),
	''' name=value (value runs up to whitespace), and a bare name. For `a="x y" b=2 c` the matches
	''' give a=x y, b=2 and c with an empty value. The closing quote left unmatched is skipped
	''' because it is not a word character.
	''' </summary>
	Private Shared NameValueStringRegex As New Regex("\s*(?<name>\w+)\s*=\s*\""(?<value>[^\""]+)|\s*(?<name>\w+)\s*=\s*(?<value>\S+)|\s*(?<name>\w+)")
	''' <summary>
	''' Cuts text into consecutive runs: plain text without %, a %...% pair, or an unclosed % up to
	''' the end. For example, "a%X%b%" gives "a", "%X%", "b" and "%". Concatenating the runs
	''' reproduces the input.
	''' </summary>
	Private Shared VarRegex As New Regex("([^%]+|%[^%]*%|%[^%]*$)")

	''' ============================================================================
	''' <summary>
	''' Trennt einen String nach Whitespaces so auf, dass keine "Fake"-Tokens erzeugt werden, ob-
	''' wohl der String Whitespaces enthält.
	''' </summary>
	''' <param name="str">String-Anweisung, die aufgesplittet werden soll.</param>
	''' <returns>StringCollection</returns>
	''' ============================================================================
	Public Shared Function SplitWhitespace(ByVal str As String, _
																				 ByVal bHandleDoubleQuotedStrings As Boolean, _
																				 ByVal bHandleSingleQuotedStrings As Boolean, _
																				 ByVal bRemoveWhitespaceTokens As Boolean) As StringCollection

		Dim strToken As String
		Dim coll As New StringCollection
		Dim MaxLen As Integer = str.Length - 1
		Dim i As Integer = 0
		Dim iClose As Integer
		Dim iStart As Integer = 0
		Dim ch As Char

		' Each pass skips leading whitespace and then emits at most one token, either quoted or
		' unquoted.
		While (i <= MaxLen)
			While (i <= MaxLen)
				ch = str(i)
				If Char.IsWhiteSpace(ch) Then i += 1 _
				Else Exit While
			End While
			If i > MaxLen Then Exit While

			' ch is the first non-whitespace character here. A quote of a handled kind starts a
			' token that ends only at the same kind of quote.
			If (bHandleDoubleQuotedStrings AndAlso ch = """"c) OrElse (bHandleSingleQuotedStrings AndAlso ch = "'"c) Then
				iStart = i + 1
				i = iStart
				'------------------------------------------------------------------
				' Suche nach Blocktrennzeichen.
				'------------------------------------------------------------------
				While (True)
					iClose = str.IndexOf(ch, i)
					' A quote in the last position cannot be doubled. Stopping here also keeps
					' str(iClose + 1) from reading past the end.
					If (iClose < 0) Or (iClose = MaxLen) Then Exit While
					' verdoppelte Blocktrenner bedeuten einfache Blocktrenner (ab 1.1.2)
					If (str(iClose + 1) <> ch) Then Exit While
					' A doubled quote is content, not a terminator, so the search continues after
					' the pair.
					i = iClose + 2
				End While
				' An unterminated quote takes the rest of the string as the token.
				If (iClose < 0) Then _
				strToken = str.Substring(iStart) _
				Else _
				strToken = str.Substring(iStart, iClose - iStart)
				' Collapses doubled quotes, so 'it''s' yields it's.
				strToken = strToken.Replace(ch & ch, CStr(ch))
				If bRemoveWhitespaceTokens Then
					' With removal on, a quoted token made only of whitespace is dropped, but a
					' kept token is not trimmed.
					If Len(strToken.Trim) Then coll.Add(strToken)
				Else
					coll.Add(strToken)
				End If

				If iClose < 0 Then
					Exit While
				Else
					' Scanning resumes right after the closing quote, so "a"b yields two tokens, a
					' and b.
					i = iClose + 1
					iStart = 0
					Continue While
				End If
			End If

			'--------------------------------------------------
			' Kein Anführungszeichen? Dann bei erstem Whitespace
			' ein neuen stringtoken hinzufügen.
			'--------------------------------------------------
			iStart = i
			i = i + 1
			' An unquoted token also ends at a handled quote character, so ab"cd" splits into ab
			' and cd.
			While (i <= MaxLen)
				ch = str(i)
				If Char.IsWhiteSpace(ch) Then Exit While
				If bHandleDoubleQuotedStrings AndAlso ch = """"c Then Exit While
				If bHandleSingleQuotedStrings AndAlso ch = "'"c Then Exit While
				i = i + 1
			End While

			strToken = str.Substring(iStart, i - iStart)
			If bRemoveWhitespaceTokens Then
				strToken = strToken.Trim
				If Len(strToken) Then coll.Add(strToken)
			Else
				coll.Add(strToken)
			End If
		End While

		Return coll
	End Function


	''' -----------------------------------------------------------------------------
	'''<summary>
	''' Uses white spaces as delimiter and handles double and single quotes.
	'''</summary>
	'''
	'''<returns>
	'''Resulting string tokens.
	'''</returns>
	'''
	''' -----------------------------------------------------------------------------
	Public Shared Function SplitWhitespace(ByVal str As String, ByVal bHandleQuotedStrings As Boolean) As StringCollection
		' The one flag governs both quote kinds, and whitespace-only tokens are kept.
		Return SplitWhitespace(str, bHandleQuotedStrings, bHandleQuotedStrings, False)
	End Function


	''' -----------------------------------------------------------------------------
	'''<summary>
	''' Splits an input string by each of the chars of “separator”, trimmes each 
	''' substring if asked for and converts it to a certain letter case.
	'''</summary>
	'''
	'''<param name="str">String to split.</param>
	'''<param name="separator">Delimiter.</param>
	'''<returns>A StringCollection containing the resulting substrings.</returns>
	''' -----------------------------------------------------------------------------
	Public Shared Function SplitToCollection(ByVal str As String, _
																					 ByVal transf As SplitTransform, _
																					 ByVal ParamArray separator() As Char) As StringCollection

		Dim result As New StringCollection
		Dim substr As String

		' Split breaks at any of the given characters.
		For Each substr In str.Split(separator)
			' Trimming runs before the emptiness test. With Trim, "a, ,b" gives a and b; without
			' it, the " " item survives.
			If 0 <> (transf And SplitTransform.Trim) Then _
				substr = substr.Trim
			' Len used as a Boolean is True when non-zero, so empty substrings are always dropped.
			If Len(substr) Then
				' When both Lower and Upper are set, Lower wins.
				If 0 <> (transf And SplitTransform.Lower) Then
					substr = substr.ToLower
				ElseIf 0 <> (transf And SplitTransform.Upper) Then
					substr = substr.ToUpper
				End If
				result.Add(substr)
			End If
		Next

		Return result

	End Function


	''' <summary>
	''' Splits an input string by a separator char, trimmes each substring and
	''' converts it to lower case if asked for so.
	''' </summary>
	''' <param name="str">String to split</param>
	''' <param name="lower">Set to Lower.</param>
	''' <param name="separator">Separator char.</param>
	''' <returns>A StringCollection containing the resulting substrings.</returns>
	Public Shared Function SplitToCollection(ByVal str As String, ByVal lower As Boolean, ByVal separator As Char) As StringCollection

		' This overload always trims.
		Dim transf As SplitTransform = SplitTransform.Trim

		If lower Then
			transf = transf Or SplitTransform.Lower
		End If

		Return SplitToCollection(str, transf, separator)

	End Function


	''' <summary>
	''' Splits an input string by "," chars, trimmes each substring and
	''' converts it to lower case if asked for so.
	''' </summary>
	''' <param name="str">String to split</param>
	''' <param name="lower">Set to lowercase</param>
	''' <returns>A StringCollection containing the resulting substrings.</returns>
	''' 
	Public Shared Function SplitToCollection(ByVal str As String, ByVal lower As Boolean) As StringCollection
		Return SplitToCollection(str, lower, ","c)
	End Function


	Public Shared Function IsInteger(ByVal str As String) As Boolean
		' Nothing and "" both count as not an integer.
		If Len(str) = 0 Then Return False
		For i = str.Length - 1 To 0 Step -1
			' Only digit characters are accepted, so a sign ("-5", "+5"), a decimal point or inner
			' spaces make the result False.
			If Not Char.IsDigit(str(i)) Then Return False
		Next
		Return True
	End Function


	Public Shared Function PrefixLines(ByVal text As String, ByVal prefix As String) As String

		Dim strbuf As New System.Text.StringBuilder
		' Empty or Nothing text gives an empty string, not a single prefix.
		If Len(text) = 0 Then Return String.Empty

		' CRLF is folded to LF so each break splits once. "a" CRLF "b" with prefix "> " becomes ">
		' a" CRLF "> b". A trailing break adds a final line holding only the prefix.
		Dim lines() As String = text.Replace(vbCrLf, vbLf).Split(vbLf)
		Dim line As String
		For Each line In lines
			If strbuf.Length > 0 Then strbuf.Append(vbCrLf)
			strbuf.Append(prefix)
			strbuf.Append(line)
		Next

		Return strbuf.ToString

	End Function


	''' -----------------------------------------------------------------------------
	'''<summary>
	''' Like the String.Split function, but doesn't care about ... vbNewLine ... VbLf or VbCr or VbCrLf, ...
	'''</summary>
	'''
	'''<param name="text">Text to process.</param>
	'''<returns>
	'''An array of strings.
	'''</returns>
	'''
	''' -----------------------------------------------------------------------------
	Public Shared Function SplitLines(ByVal text As String) As String()
		' Returns one empty element, the same result Split gives for "".
		If Len(text) = 0 Then Return New String() {String.Empty}
		' Folding CRLF to LF first keeps a CRLF pair from producing an extra empty line.
		Return text.Replace(vbCrLf, vbLf).Split(vbLf)
	End Function


	''' <summary>
	''' Splits apart an input string by the given separator into
	''' and ArrayList of integer tokens.
	''' </summary>
	''' <param name="text">The text to process.</param>
	''' <param name="separator">Seperator char.</param>
	''' <returns>Int32 array.</returns>
	Public Shared Function SplitIntoIntegerArray(ByVal text As String, ByVal separator As Char) As Integer()

		Dim result As New ArrayList
		Dim token As String

		' Each token is trimmed, and tokens that are not all digits are skipped silently. "1,
		' x,-2, 3" yields {1, 3}.
		For Each token In text.Split(separator)
			token = token.Trim
			If IsInteger(token) Then result.Add(NInteger(token))
		Next

		' ToArray with GetType(Integer) builds a typed array from the ArrayList.
		Return DirectCast(result.ToArray(GetType(Integer)), Integer())

	End Function


	''' <summary>
	''' Splits apart an input string by the "," char into
	''' and ArrayList of integer tokens.
	''' </summary>
	''' <param name="text">The text to process.</param>
	''' <returns>Int32 array.</returns>
	Public Shared Function SplitIntoIntegerArray(ByVal text As String) As Integer()
		' The one-character string "," is converted to the Char separator.
		Return SplitIntoIntegerArray(text, ",")
	End Function


	Public Shared Function XmlEncode(ByVal str As String, ByVal escChars As String) As String
		' The characters & # < > " and backslash are always escaped, ahead of any extra characters
		' the caller passes.
		escChars = "&#<>" & """" & "\" & escChars
		Dim escCharsKey(1 + Len(escChars)) As Char
		Dim ch As Char
		Dim ascii As Integer
		Dim j As Integer = 2
		If Len(escChars) > 0 Then
			For Each ch In escChars
				escCharsKey(j) = ch
				j += 1
			Next
		End If
		Dim buf As New System.Text.StringBuilder
		For Each ch In str
			' Asc maps characters through the current code page, so beyond ASCII the written
			' number can differ from the Unicode code point.
			ascii = Asc(ch)
			' Only printable ASCII from 32 to 126 passes through unchanged. Everything else
			' becomes a decimal reference, so "<" becomes "&#60;".
			If 31 < ascii AndAlso 127 > ascii AndAlso escChars.IndexOf(ch) < 0 Then
				buf.Append(ch)
			Else
				buf.Append("&"c)
				buf.Append("#"c)
				buf.Append(ascii.ToString)
				buf.Append(";"c)
			End If
		Next
		Return buf.ToString
	End Function


	''' <summary>
	''' Returns the items of a collection joined together with the given separator and prefix to each item
	''' </summary>
	''' <param name="lst">Collection to join</param>
	''' <param name="separator">Separator to be added before each item, except the first one.</param>
	''' <param name="prefix">Prefix to be added before each item.</param>
	''' <returns>Joined items as string.</returns>
	Public Shared Function JoinCollectionItems(ByVal lst As System.Collections.IEnumerable, ByVal separator As String, ByVal prefix As String) As String
		' A Nothing collection gives Nothing, while an empty collection gives "".
		If lst Is Nothing Then Return Nothing
		Dim lstitem As Object
		Dim lstitemstr As String
		Dim buf As New Text.StringBuilder
		For Each lstitem In lst
			' The separator is added once the buffer holds text, even when the current item is
			' Nothing or empty. {Nothing, "a", Nothing, "b"} joined with "," gives "a,,b".
			If buf.Length > 0 Then buf.Append(separator)
			If lstitem IsNot Nothing Then
				lstitemstr = NStr(lstitem)
				' Items whose string form is empty add no prefix and no text.
				If lstitemstr.Length Then
					buf.Append(prefix)
					buf.Append(lstitemstr)
				End If
			End If
		Next
		Return buf.ToString
	End Function


	Public Shared Function JoinCollectionItems(ByVal lst As System.Collections.IEnumerable, ByVal separator As String) As String
		Return JoinCollectionItems(lst, separator, String.Empty)
	End Function


	Public Shared Function JoinParamArrayItems(ByVal separator As String, ByVal prefix As String, ByVal ParamArray items() As Object) As String
		' The ParamArray array is passed on as an IEnumerable.
		Return JoinCollectionItems(items, separator, prefix)
	End Function


	Public Shared Function JoinStringCollectionItems(ByVal sc As StringCollection, ByVal separator As String, ByVal prefix As String) As String
		Return JoinCollectionItems(sc, separator, prefix)
	End Function


	Public Shared Function JoinStringCollectionItems(ByVal sc As StringCollection, ByVal separator As String) As String
		Return JoinCollectionItems(sc, separator)
	End Function


	Public Shared Function XmlDecode(ByVal str As String) As String

		Dim strNumber As String
		Dim iAsciiNr As Integer
		Dim iCodeStart, iCodeEnd As Integer

		If Len(str) = 0 Then Return String.Empty
		Dim buf As New System.Text.StringBuilder
		Dim i As Integer = 0
		While True
			' Only numeric references starting with "&#" are handled; named entities such as &amp;
			' are copied unchanged.
			iCodeStart = str.IndexOf("&#", i)
			If iCodeStart < 0 Then
				buf.Append(str.Substring(i))
				Exit While
			End If
			' Copies the literal text between the previous reference and this one.
			If iCodeStart > 0 Then buf.Append(str.Substring(i, iCodeStart - i))
			iCodeEnd = str.IndexOf(";"c, iCodeStart + 1)
			iCodeStart = iCodeStart + 2
			' With no ";" anywhere after it, "&#" is kept as text and scanning resumes after it.
			If iCodeEnd < 0 Then ' kein ";" gefunden, eins weitersuchen
				buf.Append("&#")
				i = iCodeStart
				Continue While
			End If
			' "A&#60;B" extracts "60" and decodes to "A<B".
			strNumber = str.Substring(iCodeStart, iCodeEnd - iCodeStart)
			iCodeStart = iCodeEnd + 1
			' A non-numeric code is copied without its "&#" and ";", so "&#x41;" becomes
			' "x41".
			If IsInteger(strNumber) Then
				' A digit run too large for Integer makes CInt throw out of the method.
				iAsciiNr = CInt(strNumber)
				Try
					' Chr is tried first, and ChrW is the fallback when Chr throws.
					buf.Append(Chr(CInt(strNumber)))
				Catch
					buf.Append(ChrW(CInt(strNumber)))
				End Try
			Else
				buf.Append(strNumber)
			End If
			i = iCodeStart
		End While

		Return buf.ToString

	End Function


	Public Shared Function UrlEncode(ByVal str As String, ByVal escChars As String, ByVal escTag As String) As String
		' Only the first character of escTag is used, and it defaults to %.
		If Len(escTag) = 0 Then
			escTag = "%"
		Else
			escTag = escTag.Chars(0)
		End If
		Dim ch As Char
		Dim buf As New System.Text.StringBuilder
		' The tag character itself is always escaped, so literal tags in the output are never
		' mistaken for codes.
		escChars = escTag & escChars
		Dim ascii, i As Integer
		For i = 0 To Len(str) - 1
			ch = str(i)
			ascii = Asc(ch)
			If 31 < ascii AndAlso 127 > ascii AndAlso escChars.IndexOf(ch) < 0 Then
				buf.Append(ch)
			ElseIf ascii > 256 Then
				buf.Append(escTag & "u" & strPadLeft(Hex(ascii), 4, "0"))
			Else
				buf.Append(escTag & strPadLeft(Hex(ascii), 2, "0"))
			End If
		Next
		Return buf.ToString
	End Function


	Public Shared Function UrlDecode(ByVal str As String, ByVal bHandleXmlEncoding As Boolean) As String

		Dim strCode As String
		Dim iAsciiNr As Integer
		Dim iCodeStart, iCodeEnd, iCodeLen As Integer

		If Len(str) = 0 Then Return String.Empty
		Dim buf As New System.Text.StringBuilder
		Dim i As Integer = 0
		While True
			' Only % is recognised, whatever tag the text was encoded with.
			iCodeStart = str.IndexOf("%"c, i)
			If iCodeStart < 0 Then
				buf.Append(str.Substring(i))
				Exit While
			End If
			If iCodeStart > 0 Then
				buf.Append(str.Substring(i, iCodeStart - i))
			End If
			' Fewer than two characters after % means the % stays literal.
			If iCodeStart + 3 > str.Length Then
				buf.Append("%"c)
				i = iCodeStart + 1
				Continue While
			End If
			' %u needs four following characters. Otherwise the two-character form is tried, and
			' "u" then fails the numeric test.
			If str.Chars(iCodeStart + 1) = "u"c AndAlso iCodeStart + 6 <= str.Length Then
				strCode = str.Substring(iCodeStart + 2, 4)
				iCodeLen = 6
			Else
				strCode = str.Substring(iCodeStart + 1, 2)
				iCodeLen = 3
			End If
			' The "&h" prefix makes IsNumeric and CInt read the code as hex. "%41" becomes "&h41",
			' which is 65, or "A".
			strCode = "&h" & strCode
			' An invalid code leaves % literal, and scanning restarts one character later.
			If Not IsNumeric(strCode) Then
				buf.Append("%"c)
				i = iCodeStart + 1
				Continue While
			End If
			iAsciiNr = CInt(strCode)
			Try
				buf.Append(Chr(CInt(strCode)))
			Catch
				buf.Append(ChrW(CInt(strCode)))
			End Try
			i = iCodeStart + iCodeLen
		End While

		' XmlDecode runs on the percent-decoded text, so "%26%2360%3B" becomes "&#60;" and then
		' "<".
		If Not bHandleXmlEncoding Then _
		Return buf.ToString _
		Else _
		Return XmlDecode(buf.ToString)

	End Function


	Public Shared Function ParseNameValueString(ByVal t As String) As StringDictionary

		' Nothing or whitespace-only input returns Nothing rather than an empty dictionary.
		If Len(t) = 0 Then Return Nothing
		t = t.Trim
		If Len(t) = 0 Then Return Nothing

		Dim m As Match

		Dim cc As MatchCollection = NameValueStringRegex.Matches(t)
		If (cc Is Nothing) OrElse (cc.Count = 0) Then Return Nothing

		Dim dict As New StringDictionary
		Dim grp As Group

		For Each m In cc
			grp = m.Groups("name")
			If grp.Success Then
				' A later duplicate name overwrites an earlier one, and StringDictionary keys are
				' case-insensitive. A bare name maps to "" because the failed value group has an
				' empty Value.
				dict(grp.Value) = m.Groups("value").Value
			End If
		Next

		Return dict

	End Function


	Public Shared Function ParseVariablesString(ByVal value As String) As StringCollection

		Dim result As New StringCollection
		Dim m As Match
		' The returned runs keep their order and their % signs, as cut by VarRegex.
		Dim cc As MatchCollection = VarRegex.Matches(value)

		If cc Is Nothing Then Return result

		For Each m In cc
			result.Add(m.Value)
		Next

		Return result

	End Function


	Public Shared Function ExpandVariables(ByVal vars As StringDictionary, ByVal value As String, ByVal bExpandEnvironmentVariables As Boolean) As String

		Dim m As Match
		Dim s As String
		Dim cc As MatchCollection = VarRegex.Matches(value)

		If (cc Is Nothing) OrElse (cc.Count = 0) Then
			s = value
		Else
			Dim buf As New System.Text.StringBuilder
			For Each m In cc
				s = m.Value
				' Only %name% with a non-empty name is looked up, so "%%" stays literal. Unknown
				' names keep their percent signs: with x=1, "a%x%b%y%" gives "a1b%y%".
				If s.Length > 2 AndAlso s.StartsWith("%") AndAlso s.EndsWith("%") Then
					s = s.Substring(1, s.Length - 2)
					If vars.ContainsKey(s) Then
						s = vars(s)
					End If
				End If
				buf.Append(s)
			Next
			s = buf.ToString
		End If

		' Environment expansion runs on the already substituted text. It can therefore fill names
		' left unresolved and also expands % references inside inserted values.
		If bExpandEnvironmentVariables Then _
		s = Environment.ExpandEnvironmentVariables(s)

		Return s

	End Function


	Public Shared Function ExpandVariables(ByVal vars As StringDictionary, ByVal value As String) As String
		' This overload always expands environment variables too.
		Return ExpandVariables(vars, value, True)
	End Function


	Public Shared Function FormatCommandLineArgValue(ByVal a As String) As String
		' Backslashes are doubled before quotes are escaped, so the added escape backslashes are
		' not doubled again. a"b\ becomes "a\"b\\".
		a = a.Replace("\", "\\")
		a = a.Replace("""", "\""")
		Return """" + a + """"
	End Function


	Public Shared ReadOnly Whitespace As New Regex("\s+")
	''' <summary>
	''' The alternatives are a literal run without "{", an unclosed "{" to the end,
	''' {pre[field]post}, or {field}. In "{Mr. [name]!}", pre is "Mr. ", the field is name and post
	''' is "!".
	''' </summary>
	Private Shared FormatStringRegex As New Regex("([^{]+|{[^}]*$|{(?<pre>[^\[}]*)\[(?<field>[^\]}]*)\](?<post>[^}]*)})|{(?<field>[^}]*)}")

	Private Shared Function FormatDataInternal(ByVal formatString As String, ByVal data As Object, ByVal formatProvider As IFormatProvider) As String

		' Nothing data gives an empty string.
		If data Is Nothing Then Return String.Empty
		Dim dict As IDictionary = Nothing
		Dim rec As IDataRecord = Nothing
		' Data that is not an IDataRecord is cast to IDictionary, so any other type throws an
		' InvalidCastException.
		If TypeOf data Is IDataRecord Then _
		rec = DirectCast(data, IDataRecord) _
		Else _
		dict = DirectCast(data, IDictionary)

		Dim m As Match
		Dim g As Group
		Dim cc As MatchCollection = FormatStringRegex.Matches(formatString)
		Dim o As Object
		Dim formatText As String
		Dim formatSpec As String
		Dim posFormat As Integer
		Dim posCol As Integer
		Dim i As Integer

		If (cc Is Nothing) OrElse (cc.Count = 0) Then Return formatString

		Dim rslt As New Text.StringBuilder
		For Each m In cc
			formatText = m.Value
			g = m.Groups("field")
			' Literal runs and unclosed braces are copied verbatim.
			If Not g.Success Then
				rslt.Append(m.Value)
			Else
				formatText = g.Value
				' A field reads name,width:format. The format is cut off first at ":", then the
				' width at ",". "{Price,-8:N2}" gives name Price, width -8 and format N2.
				posFormat = formatText.IndexOf(":"c)
				If posFormat > 0 Then
					formatSpec = formatText.Substring(posFormat + 1)
					formatText = formatText.Substring(0, posFormat)
				Else
					formatSpec = String.Empty
				End If
				posCol = formatText.IndexOf(","c)
				If posCol > 0 Then
					' A width that is not numeric makes CInt throw.
					i = CInt(formatText.Substring(posCol + 1))
					formatText = formatText.Substring(0, posCol)
				Else
					i = 0
				End If
				If Not rec Is Nothing Then
					' An all-digit name is an ordinal. Otherwise the name is used only when
					' TDataHelper.FindOrdinal returns a non-negative value; any other name counts
					' as missing.
					If IsInteger(formatText) Then
						o = rec(CInt(formatText))
					ElseIf TDataHelper.FindOrdinal(rec, formatText) >= 0 Then
						o = rec(formatText)
					Else
						o = Nothing
					End If
				Else
					o = dict(formatText)
				End If
				' A missing, Nothing or DBNull value drops the whole placeholder, including its
				' pre and post text. This lets surrounding text appear only when the value exists.
				If (Not o Is Nothing) AndAlso (Not o Is DBNull.Value) Then
					rslt.Append(m.Groups("pre").Value)
					If TypeOf o Is IFormattable Then
						formatText = DirectCast(o, IFormattable).ToString(formatSpec, formatProvider)
						' A negative width pads on the left and a positive one on the right.
						' "3.50" with width -8 becomes "    3.50". Values that are not
						' IFormattable ignore both the format and the width.
						If i <> 0 AndAlso Len(formatText) < Math.Abs(i) Then
							If i < 0 Then
								formatText = formatText.PadLeft(-i)
							Else
								formatText = formatText.PadRight(i)
							End If
						End If
						rslt.Append(formatText)
					Else
						rslt.Append(o.ToString)
					End If
					rslt.Append(m.Groups("post").Value)
				End If
			End If
		Next

		Return rslt.ToString

	End Function


	Public Shared Function FormatDataRecord(ByVal formatString As String, ByVal rec As IDataRecord, ByVal formatProvider As IFormatProvider) As String
		Return FormatDataInternal(formatString, rec, formatProvider)
	End Function


	Public Shared Function FormatDataRecord(ByVal formatString As String, ByVal rec As IDataRecord) As String

		Dim rslt As New Text.StringBuilder
		Dim i, n As Integer

		' An empty template is replaced by one listing up to the first five fields, such as
		' "Id=[{0}] Name=[{1}]". The brackets there lie outside the braces and stay literal.
		If Len(formatString) = 0 Then
			n = rec.FieldCount
			If n > 5 Then n = 5
			For i = 0 To n - 1
				If rslt.Length > 0 Then rslt.Append(" "c)
				rslt.Append(rec.GetName(i) + "=[{" + CStr(i) + "}]")
			Next
			formatString = rslt.ToString
		End If

		' Formats with the current culture.
		Return FormatDataRecord(formatString, rec, System.Globalization.CultureInfo.CurrentCulture)

	End Function


	Public Shared Function FormatDataRecord(ByVal rec As IDataRecord) As String
		Return FormatDataRecord(String.Empty, rec)
	End Function


	Public Shared Function FormatDictionary(ByVal formatString As String, ByVal dict As IDictionary, ByVal formatProvider As IFormatProvider) As String
		Return FormatDataInternal(formatString, dict, formatProvider)
	End Function


	Public Shared Function FormatDictionary(ByVal formatString As String, ByVal dict As IDictionary) As String
		Return FormatDataInternal(formatString, dict, System.Globalization.CultureInfo.CurrentCulture)
	End Function


	Public Shared Function FormatDecimalType(ByVal value As Decimal) As String

		' Whole values print without a decimal point, so 3.00D gives "3". Other values show up to
		' 29 fractional digits without trailing zeros, so 2.50D gives "2.5".
		If (Math.Truncate(value) = value) Then
			Return value.ToString("0")
		End If

		Return value.ToString("0.#############################")

	End Function


	Private Shared BlankLineRegex As New Regex("^\s*$", RegexOptions.Multiline)

	Public Shared Function RemoveBlankLines(ByVal text As String) As String
		Dim s As String
		Dim buf As New Text.StringBuilder
		For Each s In SplitLines(text)
			' Lines holding only whitespace are dropped. Each kept line is followed by CRLF, so a
			' non-empty result ends with CRLF, and empty input gives "".
			If Not BlankLineRegex.IsMatch(s) Then
				buf.Append(s)
				buf.Append(vbCrLf)
			End If
		Next
		Return buf.ToString
	End Function


	Public Shared Function GetRandomString(ByVal cc As Integer, ByVal seed As Integer) As String

		Dim buf As New Text.StringBuilder
		Const chars As String = "0123456789+-*/=@&_()[]ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz"
		Dim rnd As Random

		' A seed of 0 means a time-based seed; any other seed repeats the same sequence.
		If seed = 0 Then
			rnd = New Random
		Else
			rnd = New Random(seed)
		End If

		' A count of zero or less gives an empty string. Next excludes its upper bound, so every
		' index falls within chars.
		While cc > 0
			buf.Append(chars.Chars(rnd.Next(0, chars.Length)))
			cc -= 1
		End While

		Return buf.ToString

	End Function


	Public Shared Function LevenshteinDistance(ByVal s As String, ByVal t As String, ByVal ignoreCase As Boolean, ByVal removeWhitespace As Boolean) As Integer
		Dim dist As New TLevenshteinDistance(ignoreCase, removeWhitespace)
		Return dist.CalcDistance(s, t)
	End Function


	Public Shared Function LevenshteinDistance(ByVal s As String, ByVal t As String, ByVal ignoreCase As Boolean) As Integer
		' Whitespace is kept in this overload.
		Return LevenshteinDistance(s, t, ignoreCase, False)
	End Function


	Public Shared Function FindStringInList(ByVal s As String, ByVal list As ICollection, ByVal ignoreCase As Boolean) As Integer

		Dim lstItem As String
		Dim i As Integer = 0

		' Each item is converted to String as it is read. The result is the position in
		' enumeration order, or -1 when nothing matches.
		For Each lstItem In list
			If 0 = String.Compare(s, lstItem, ignoreCase) Then Return i
			i += 1
		Next

		Return -1

	End Function


	Public Shared Function CheckEmailAddressFormat(ByVal addr As String) As Boolean

		Dim m As Match
		Dim token As String
		Dim addrPartsNS() As String
		Dim addrParts() As String
		Dim localParts() As String

		' Requires exactly one @, a local part of 1 to 64 characters and a domain of 1 to 255.
		m = Text.RegularExpressions.Regex.Match(addr, "^[^@]{1,64}@[^@]{1,255}$")
		If Not m.Success Then Return False

		addrPartsNS = addr.Split("@"c)
		' Each dot-separated local atom is checked on its own, so a leading, trailing or doubled
		' dot yields an empty atom that fails.
		localParts = addrPartsNS(0).Split("."c)
		For Each token In localParts
			m = Text.RegularExpressions.Regex.Match(token, "^(([A-Za-z0-9!#$%&'*+/=?^_`{|}~-][A-Za-z0-9!#$%&'*+/=?^_`{|}~\.-]{0,63})|(\""[^(\\|\"")]{0,62}\""))$")
			If Not m.Success Then Return False
		Next

		m = Text.RegularExpressions.Regex.Match(addrPartsNS(1), "^\[?[0-9\.]+\]?$")
		If Not m.Success Then
			addrParts = addrPartsNS(1).Split("."c)
			' Otherwise at least two labels are needed, each starting and ending with a letter or
			' digit, with hyphens allowed only inside.
			If addrParts.Length < 2 Then Return False
			For Each token In addrParts
				m = Text.RegularExpressions.Regex.Match(token, "^(([A-Za-z0-9][A-Za-z0-9-]{0,61}[A-Za-z0-9])|([A-Za-z0-9]+))$")
				If Not m.Success Then Return False
			Next
		End If

		Return True

	End Function


	Public Shared Function RemoveWhitespace(ByVal s As String) As String
		' Removes every run of whitespace by means of the shared Whitespace regex.
		Return Whitespace.Replace(s, String.Empty)
	End Function


	Public Shared Function EncryptStringToBase64(ByVal value As String, ByVal cr As Security.Cryptography.SymmetricAlgorithm) As String

		Dim b() As Byte
		Dim ms As New IO.MemoryStream
		Dim ct As Security.Cryptography.ICryptoTransform = cr.CreateEncryptor
		Dim cs As New Security.Cryptography.CryptoStream(ms, ct, Security.Cryptography.CryptoStreamMode.Write)

		' The text is encrypted as UTF-8 bytes with the key and IV already set on cr. Decrypting
		' needs the same settings.
		b = System.Text.Encoding.UTF8.GetBytes(value)
		cs.Write(b, 0, b.Length)
		' FlushFinalBlock writes the final padded block before the buffer is read, and ToArray
		' still works after the stream is closed.
		cs.FlushFinalBlock()
		cs.Close()

		Return Convert.ToBase64String(ms.ToArray)

	End Function


	Public Shared Function DecryptStringFromBase64(ByVal value As String, ByVal ca As Security.Cryptography.SymmetricAlgorithm) As String

		Dim b As Byte() = Convert.FromBase64String(value)
		Dim ms As New IO.MemoryStream(b)
		Dim ct As Security.Cryptography.ICryptoTransform = ca.CreateDecryptor
		Dim cs As New Security.Cryptography.CryptoStream(ms, ct, Security.Cryptography.CryptoStreamMode.Read)
		' Reverses EncryptStringToBase64: Base64 to bytes, then decryption, then UTF-8 text read
		' to the end.
		Dim r As New IO.StreamReader(cs, System.Text.Encoding.UTF8)
		Dim s As String = r.ReadToEnd
		cs.Close()

		Return s

	End Function


End Class


''' <summary>
''' Holds a fixed operand and comparer, so its Equals(String) fits where a Predicate(Of String) is
''' expected.
''' </summary>
Public Class TStringPredicateHlp

	Private m_op As String
	Private m_cmp As StringComparer

	Public Sub New(ByVal op As String, ByVal comparer As StringComparer)
		m_op = op
		m_cmp = comparer
	End Sub

	Public Function Equals(ByVal s As String) As Boolean
		' Case and culture rules come from the comparer given at construction.
		Return m_cmp.Compare(s, m_op) = 0
	End Function

End Class
