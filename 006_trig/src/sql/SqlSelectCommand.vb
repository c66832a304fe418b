' Holds the clauses of a SQL select as separate strings and assembles them on demand, either into
' the select itself or into a statement that counts the rows the same source and filter produce.
' GetSelectCommand joins the clauses in SQL order and skips the empty ones. GetCountCommand wraps
' the source in a derived table and relies on a SqlFormatter for aliasing and for one dialect
' difference. Cloning copies every clause into a new instance of the runtime type, and CompareTo
' orders commands by comparing the clauses one at a time.
Imports System.Text

Namespace sql
	<Serializable(), System.ComponentModel.DesignTimeVisible(False)> _
	Public Class SqlSelectCommand
		Inherits TBaseComponent
		Implements ICloneable, IComparable(Of SqlSelectCommand)

#Region " Private vars "
		Protected m_Distinct As Boolean = False
		''' <summary>
		''' An empty field list means "*" in GetSelectCommand.
		''' </summary>
		Protected m_Fields As String = String.Empty
		Protected m_From As String = String.Empty
		Protected m_Where As String = String.Empty
		Protected m_Having As String = String.Empty
		Protected m_OrderBy As String = String.Empty
		Protected m_GroupBy As String = String.Empty
		''' <summary>
		''' Read only by GetCountCommand; when empty, the count uses m_From instead.
		''' </summary>
		Protected m_CountFrom As String = String.Empty
#End Region

#Region " Constructor "
		Public Sub New()
			MyBase.New()
		End Sub
		''' <summary>
		''' Distinct, Having, GroupBy and CountFrom keep their defaults here (False and empty
		''' strings).
		''' </summary>
		Public Sub New(ByVal fields As String, ByVal from As String, ByVal where As String, ByVal orderby As String)
			MyBase.New()
			m_Fields = fields
			m_From = from
			m_Where = where
			m_OrderBy = orderby
		End Sub
#End Region

#Region " Properties "
		<System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue("")> _
		Public Property Fields() As String
			Get
				Return m_Fields
			End Get
			Set(ByVal Value As String)
				m_Fields = Value
			End Set
		End Property

		<System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue(False)> _
		Public Property Distinct() As Boolean
			Get
				Return m_Distinct
			End Get
			Set(ByVal Value As Boolean)
				m_Distinct = Value
			End Set
		End Property

		<System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue("")> _
		Public Property Where() As String
			Get
				Return m_Where
			End Get
			Set(ByVal Value As String)
				m_Where = Value
			End Set
		End Property

		<System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue("")> _
		Public Property Having() As String
			Get
				Return m_Having
			End Get
			Set(ByVal Value As String)
				m_Having = Value
			End Set
		End Property

		<System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue("")> _
		Public Property From() As String
			Get
				Return m_From
			End Get
			Set(ByVal Value As String)
				m_From = Value
			End Set
		End Property

		<System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue("")> _
		Public Property CountFrom() As String
			Get
				Return m_CountFrom
			End Get
			Set(ByVal Value As String)
				m_CountFrom = Value
			End Set
		End Property

		<System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue("")> _
		Public Property OrderBy() As String
			Get
				Return m_OrderBy
			End Get
			Set(ByVal Value As String)
				m_OrderBy = Value
			End Set
		End Property

		<System.ComponentModel.Browsable(True), System.ComponentModel.DefaultValue("")> _
		Public Property GroupBy() As String
			Get
				Return m_GroupBy
			End Get
			Set(ByVal Value As String)
				m_GroupBy = Value
			End Set
		End Property
#End Region

#Region " Methods "
		''' <summary>
		''' Clause texts are inserted verbatim in the order distinct, fields, from, where, group by,
		''' having, order by. For example, empty Fields, From "t", Where "a=1" and OrderBy "b" give
		''' "select * from t where a=1 order by b". The from clause is written even when From is
		''' empty.
		''' </summary>
		Public Function GetSelectCommand() As String
			Dim sb As New StringBuilder
			sb.Append("select ")
			If m_Distinct Then sb.Append("distinct ")
			If (Len(m_Fields) <> 0) Then
				sb.Append(m_Fields)
			Else
				sb.Append("*")
			End If

			sb.Append(" from " & m_From)
			If (Len(m_Where) <> 0) Then sb.Append(" where " & m_Where)
			If (Len(m_GroupBy) <> 0) Then sb.Append(" group by " & m_GroupBy)
			If (Len(m_Having) <> 0) Then sb.Append(" having " & m_Having)
			If (Len(m_OrderBy) <> 0) Then sb.Append(" order by " & m_OrderBy)
			Return sb.ToString

		End Function

		''' <summary>
		''' Counts the rows of an inner select that projects only a constant null aliased "d", so
		''' the real field list plays no part. With a GroupBy the result is the number of groups.
		''' Having and OrderBy are not carried into the count.
		''' </summary>
		Public Function GetCountCommand(ByVal countFieldName As String, ByVal fmt As SqlFormatter) As String
			Dim sb As New StringBuilder
			sb.Append("select ")
			' A non-empty countFieldName names the count column through the formatter's alias
			' syntax.
			If (Len(countFieldName) <> 0) Then
				sb.Append(fmt.AliasExpr("count(*)", countFieldName))
			Else
				sb.Append("count(*)")
			End If
			sb.Append(" from (select ")
			sb.Append(fmt.AliasExpr("null", "d"))
			sb.Append(" from ")
			' CountFrom lets the count read from a different source than the select, for example
			' one without joins that only add columns.
			If (Len(m_CountFrom) <> 0) Then
				sb.Append(m_CountFrom)
			Else
				sb.Append(m_From)
			End If

			If (Len(m_Where) <> 0) Then
				sb.Append(" where ")
				sb.Append(m_Where)
			End If

			If (Len(m_GroupBy) <> 0) Then
				sb.Append(" group by ")
				sb.Append(m_GroupBy)
			End If

			sb.Append(")"c)

			' Only for the sdbtSql7 dialect is the derived table given an alias. That alias is
			' countFieldName plus "s", so "cnt" becomes "as cnts", or "as c" when no name is
			' given.
			If (fmt.DbType = SqlFormatter.DatabaseType.sdbtSql7) Then
				If (Len(countFieldName) <> 0) Then
					sb.AppendFormat(" as {0}s", countFieldName)
				Else
					sb.Append(" as c")
				End If
			End If

			Return sb.ToString
		End Function
#End Region

#Region " Clone function "
		Protected Overridable Function CloneInternal() As SqlSelectCommand
			' Creating the instance from Me.GetType makes a subclass clone as its own type, which
			' requires a public parameterless constructor. Only the fields declared here are
			' copied, so an override has to copy any state a subclass adds.
			Dim oClone As SqlSelectCommand = CType(System.Activator.CreateInstance(Me.GetType), SqlSelectCommand)
			oClone.m_Distinct = m_Distinct
			oClone.m_Fields = m_Fields
			oClone.m_From = m_From
			oClone.m_Where = m_Where
			oClone.m_Having = m_Having
			oClone.m_OrderBy = m_OrderBy
			oClone.m_GroupBy = m_GroupBy
			oClone.m_CountFrom = m_CountFrom
			Return oClone
		End Function
		''' <summary>
		''' The explicit ICloneable implementation stays private so that the public Clone can return
		''' the typed SqlSelectCommand.
		''' </summary>
		Private Function ICloneable_Clone() As Object Implements System.ICloneable.Clone
			Return CloneInternal()
		End Function
		Public Function Clone() As SqlSelectCommand
			Return CloneInternal()
		End Function
#End Region

#Region " IComparable "
		Public Function CompareTo(ByVal other As SqlSelectCommand) As Integer Implements IComparable(Of SqlSelectCommand).CompareTo
			' A null other sorts before any instance.
			If other Is Nothing Then Return 1

			' Boolean.CompareTo places False before True, so non-distinct commands come first.
			If m_Distinct <> other.m_Distinct Then Return m_Distinct.CompareTo(other.m_Distinct)

			' The remaining clauses are compared ordinally, which is case-sensitive and
			' culture-independent, in the order Fields, From, Where, Having, OrderBy, GroupBy,
			' CountFrom. The first difference decides the result.
			Dim result As Integer = String.CompareOrdinal(m_Fields, other.m_Fields)
			If result <> 0 Then Return result
			result = String.CompareOrdinal(m_From, other.m_From)
			If result <> 0 Then Return result
			result = String.CompareOrdinal(m_Where, other.m_Where)
			If result <> 0 Then Return result
			result = String.CompareOrdinal(m_Having, other.m_Having)
			If result <> 0 Then Return result
			result = String.CompareOrdinal(m_OrderBy, other.m_OrderBy)
			If result <> 0 Then Return result
			result = String.CompareOrdinal(m_GroupBy, other.m_GroupBy)
			If result <> 0 Then Return result
			result = String.CompareOrdinal(m_CountFrom, other.m_CountFrom)
			If result <> 0 Then Return result

			Return 0
		End Function
#End Region

	End Class
End Namespace
