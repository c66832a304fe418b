' Builds SQL text from pieces. SqlStringBuilder joins fragments with a separator and formats
' comparison values through a SqlFormatter. In logical mode it leaves out the separator right
' after "(" or right before ")", so grouped conditions can be opened and closed with plain Append
' calls. SqlWhereStringBuilder is the same builder with logical mode on and " and " as the default
' separator. SqlUpdateCommand keeps field values in a Hashtable together with a target, a where
' clause and an output clause, and renders them as an UPDATE or an INSERT statement, with columns
' in the table's key enumeration order rather than insertion order.
Imports System.Text

Namespace sql
	Public Class SqlStringBuilder
		Private m_Fmt As SqlFormatter
		Private m_DefaultSeparator As String
		''' <summary>
		''' When True, Append checks the neighbouring characters so that no separator lands just
		''' inside parentheses.
		''' </summary>
		Private m_HandleLogicalExpr As Boolean = False
		Private m_SB As StringBuilder

		Public Sub New(ByVal fmt As SqlFormatter, ByVal defaultSeparator As String)
			Me.New(fmt, defaultSeparator, False)
		End Sub
		Public Sub New(ByVal fmt As SqlFormatter, ByVal defaultSeparator As String, ByVal handleLogicalExpr As Boolean)
			m_Fmt = fmt
			m_DefaultSeparator = defaultSeparator
			m_HandleLogicalExpr = handleLogicalExpr

			m_SB = New StringBuilder
		End Sub

		Public ReadOnly Property Fmt() As SqlFormatter
			Get
				Return m_Fmt
			End Get
		End Property

		Public Overrides Function ToString() As String
			Return m_SB.ToString
		End Function

		Public Function IsEmpty() As Boolean
			Return (m_SB.Length = 0)
		End Function

		Public Sub Clear()
			m_SB.Length = 0
		End Sub

		''' <summary>
		''' An empty s is ignored, and no separator is written while the builder is still empty. For
		''' example, with logical handling, content "(" followed by Append("(a = 1)", " and ") gives
		''' "((a = 1)" and not "( and (a = 1)". Appending ")" after that adds no separator either.
		''' </summary>
		Public Overloads Sub Append(ByVal s As String, ByVal separator As String)
			If Len(s) = 0 Then Return
			If Len(separator) <> 0 AndAlso m_SB.Length > 0 Then
				Dim doAppend As Boolean = True
				If m_HandleLogicalExpr Then
					Dim ch As Char
					Dim i As Integer
					' Finds the last non-whitespace character already written. The separator is
					' dropped if that character is "(".
					For i = m_SB.Length - 1 To 0 Step -1
						ch = m_SB(i)
						If Not Char.IsWhiteSpace(ch) Then
							If ch = "("c Then
								doAppend = False
							End If
							Exit For
						End If
					Next
					' The loop ran past index 0, which means the builder holds only whitespace, so
					' no separator is written.
					If (i < 0) Then doAppend = False
					If doAppend Then
						' Finds the first non-whitespace character of s. The separator is dropped
						' if it is ")".
						For i = 0 To s.Length - 1
							ch = s(i)
							If Not Char.IsWhiteSpace(ch) Then
								If ch = ")"c Then
									doAppend = False
								End If
								Exit For
							End If
						Next
					End If
				End If
				If doAppend Then
					m_SB.Append(separator)
				End If
			End If
			m_SB.Append(s)
		End Sub

		Public Overloads Sub Append(ByVal s As String)
			Append(s, m_DefaultSeparator)
		End Sub

		Private Sub AppendClauseInt(ByVal fld As String, ByVal fmtValue As String, ByVal [operator] As String)
			' With no operator given, equality is used. Only "=" is turned into "is" when the
			' formatted value is NULL in any letter case, giving "(fld is NULL)". Other operators
			' are kept as they are.
			If Len([operator]) = 0 Then [operator] = "="
			If [operator] = "=" AndAlso fmtValue.ToUpper = "NULL" Then [operator] = "is"
			' Each clause is wrapped in parentheses, so it combines correctly with the separators
			' and with the logical-mode checks.
			Append("(" & fld & " " & [operator] & " " & fmtValue & ")")
		End Sub

		Public Overloads Sub AppendClause(ByVal fld As String, ByVal value As String, ByVal [operator] As String)
			AppendClauseInt(fld, m_Fmt.SqlStr(value), [operator])
		End Sub
		Public Overloads Sub AppendClause(ByVal fld As String, ByVal value As String)
			AppendClause(fld, value, Nothing)
		End Sub

		Public Overloads Sub AppendClause(ByVal fld As String, ByVal value As Date, ByVal [operator] As String)
			AppendClauseInt(fld, m_Fmt.SqlDate(value), [operator])
		End Sub
		Public Overloads Sub AppendClause(ByVal fld As String, ByVal value As Date)
			AppendClause(fld, value, Nothing)
		End Sub

		Public Overloads Sub AppendClause(ByVal fld As String, ByVal value As Integer, ByVal [operator] As String)
			' Integers are written as plain digits, without quoting.
			AppendClauseInt(fld, value.ToString, [operator])
		End Sub
		Public Overloads Sub AppendClause(ByVal fld As String, ByVal value As Integer)
			AppendClause(fld, value, Nothing)
		End Sub

		Public Sub AppendLikeClause(ByVal fld As String, ByVal value As String)
			Append("(" & fld & " like " & m_Fmt.SqlLike(value) & ")")
		End Sub

		Public Overloads Sub AppendDateIntervalClause(ByVal fld As String, ByVal d1 As Date, ByVal d2 As Date, ByVal includeTime As Boolean)
			Append(m_Fmt.SqlDateInverval(fld, d1, d2, includeTime))
		End Sub
		''' <summary>
		''' This overload passes includeTime as False to the formatter.
		''' </summary>
		Public Overloads Sub AppendDateIntervalClause(ByVal fld As String, ByVal d1 As Date, ByVal d2 As Date)
			Append(m_Fmt.SqlDateInverval(fld, d1, d2, False))
		End Sub

	End Class

	Public Class SqlUpdateCommand
		''' <summary>
		''' Maps field names to values. Enumerating the keys does not follow insertion order, and
		''' both command builders use that enumeration order.
		''' </summary>
		Private m_Items As Hashtable
		Private m_Target As String
		Private m_Where As String
		Private m_Output As String


		Public Sub New()
			m_Items = New Hashtable
		End Sub

		Public ReadOnly Property [Fields]() As System.Collections.ICollection
			Get
				Return m_Items.Keys
			End Get
		End Property

		Public ReadOnly Property HasItem(ByVal field As String) As Boolean
			Get
				Return m_Items.ContainsKey(field)
			End Get
		End Property

		Default Public Property Item(ByVal field As String) As Object
			Get
				Return m_Items(field)
			End Get
			Set(ByVal Value As Object)
				m_Items(field) = Value
			End Set
		End Property

		''' <summary>
		''' A missing key reads as Nothing and is treated like DBNull. The typed getters then return
		''' their defaults: empty string, 0, False, TDateTime.NullDate or 0. A stored value of
		''' another type goes through CType.
		''' </summary>
		Public Function GetString(ByVal field As String) As String
			Dim d As Object = m_Items(field)
			If d Is DBNull.Value OrElse d Is Nothing Then Return String.Empty
			Return CType(d, String)
		End Function
		Public Function GetInteger(ByVal field As String) As Integer
			Dim d As Object = m_Items(field)
			If d Is DBNull.Value OrElse d Is Nothing Then Return Nothing
			Return CType(d, Integer)
		End Function
		Public Function GetBoolean(ByVal field As String) As Boolean
			Dim d As Object = m_Items(field)
			If d Is DBNull.Value OrElse d Is Nothing Then Return Nothing
			Return CType(d, Boolean)
		End Function
		Public Function GetDateTime(ByVal field As String) As DateTime
			Dim d As Object = m_Items(field)
			If d Is DBNull.Value OrElse d Is Nothing Then Return TDateTime.NullDate
			Return CType(d, Date)
		End Function
		Public Function GetDecimal(ByVal field As String) As Decimal
			Dim d As Object = m_Items(field)
			If d Is DBNull.Value OrElse d Is Nothing Then Return 0.0@
			Return CType(d, Decimal)
		End Function

		Public Sub SetItem(ByVal field As String, ByVal value As Object)
			Item(field) = value
		End Sub
		''' <summary>
		''' A longer value is cut to its first maxLength characters. Nothing is stored unchanged.
		''' </summary>
		Public Sub SetString(ByVal field As String, ByVal value As String, ByVal maxLength As Integer)
			If Not value Is Nothing AndAlso value.Length > maxLength Then value = value.Substring(0, maxLength)
			Item(field) = value
		End Sub

		Public Sub RemoveItem(ByVal field As String)
			m_Items.Remove(field)
		End Sub

		''' <summary>
		''' The result lines up with fields index by index. Names with no entry give Nothing.
		''' </summary>
		Public Function GetValues(ByVal fields() As String) As Object()
			Dim len As Integer = fields.Length
			Dim values(len - 1) As Object
			For i As Integer = 0 To len - 1
				values(i) = Item(fields(i))
			Next
			Return values
		End Function

		Public Property Target() As String
			Get
				Return m_Target
			End Get
			Set(ByVal Value As String)
				m_Target = Value
			End Set
		End Property

		Public Property Where() As String
			Get
				Return m_Where
			End Get
			Set(ByVal Value As String)
				m_Where = Value
			End Set
		End Property

		Public Property Output() As String
			Get
				Return m_Output
			End Get
			Set(ByVal Value As String)
				m_Output = Value
			End Set
		End Property

		Public Sub Clear()
			m_Items.Clear()
			m_Where = Nothing
			m_Target = Nothing
			m_Output = Nothing
		End Sub

		''' <summary>
		''' Each key goes through MakeID and each value through SqlObj, with commas between the
		''' pairs. Target and Where are written verbatim.
		''' </summary>
		Public Function GetUpdateCommand(ByVal fmt As SqlFormatter) As String
			Dim i As Integer
			Dim fld As String

			Dim sb As New StringBuilder

			sb.Append("UPDATE ")
			sb.Append(m_Target)
			sb.Append(" SET ")

			i = 0
			For Each fld In m_Items.Keys
				If i > 0 Then sb.Append(","c)
				sb.Append(fmt.MakeID(fld))
				sb.Append("="c)
				sb.Append(fmt.SqlObj(m_Items(fld)))
				i += 1
			Next

			If Len(m_Where) <> 0 Then
				sb.Append(" WHERE " & m_Where)
			End If

			Return sb.ToString
		End Function

		''' <summary>
		''' The column list and the value list come from two passes over the same Keys collection
		''' with no change to the table in between, so the columns and values line up.
		''' </summary>
		Public Function GetInsertCommand(ByVal fmt As SqlFormatter) As String
			Dim total As Integer
			Dim i As Integer
			Dim fld As String

			Dim sb As New StringBuilder
			total = m_Items.Keys.Count
			sb.Append("INSERT INTO ")
			sb.Append(m_Target)
			sb.Append(" (")
			i = 0
			For Each fld In m_Items.Keys
				sb.Append(fmt.MakeID(fld))
				i += 1
				' The running count is checked against total so that a comma follows every item
				' except the last.
				If i < total Then sb.Append(","c)
			Next

			sb.Append(")")
			' The OUTPUT clause goes between the column list and VALUES.
			If Not String.IsNullOrEmpty(m_Output) Then
				sb.Append(" OUTPUT ")
				sb.Append(m_Output)
			End If

			sb.Append(" VALUES (")
			i = 0
			For Each fld In m_Items.Keys
				sb.Append(fmt.SqlObj(m_Items(fld)))
				i += 1
				If i < total Then sb.Append(","c)
			Next

			sb.Append(")"c)

			Return sb.ToString
		End Function
	End Class

	''' <summary>
	''' Logical handling is always on here. The one-argument constructor joins conditions with " and
	''' ".
	''' </summary>
	Public Class SqlWhereStringBuilder
		Inherits SqlStringBuilder

		Public Sub New(ByVal fmt As SqlFormatter, ByVal separator As String)
			MyBase.New(fmt, separator, True)
		End Sub
		Public Sub New(ByVal fmt As SqlFormatter)
			MyBase.New(fmt, " and ", True)
		End Sub

	End Class
End Namespace
