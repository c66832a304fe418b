Imports System.IO
Imports System.Globalization
Imports System.Text

Public Class TCsvWriter: Implements IDisposable

	Public Structure CsvField
		Public DisplayName As String
		Public DataType As TypeCode
	End Structure

	Protected m_Fields() As CsvField
	Private m_ci As CultureInfo 'Culture
	Private m_ListSeparator As String 'Séparateur de listes
	Private m_DecimalSeparator As String 'Séparateur décimal
	Private m_Writer As TextWriter 'Flux d'écriture
	Private m_RecValues() As Object 'Extraction des valeurs d'enregistrement

	Public Shared Function WriteReader(rd As TDataReader, ByVal [file] As String) As Integer
		Dim w As New TCsvWriter([file])
		Return w.WriteReader(rd)
	End Function

	Public Shared Sub WriteRecordCollection(rc As TDataRecordCollection, ByVal [file] As String)
		Dim w As New TCsvWriter([file], False)
		w.WriteRecordCollection(rc)
		w.Dispose()
	End Sub

	Public Shared Sub WriteRecord(rec As TDataRecord, ByVal [file] As String)
		Dim rc As New TDataRecordCollection(rec.Fields)
		rc.AddRecord(rec)
		WriteRecordCollection(rc, [file])
	End Sub


	Public Shared Function OpenWriter([file] As String, _
					fields() As CsvField, _
					bWriteHeader As Boolean) As TCsvWriter
		Dim tcw As New TCsvWriter([file])
		If fields IsNot Nothing Then
			' The array is cloned so later changes by the caller do not reach the writer. A header
			' is written only when fields are given.
			tcw.m_Fields = fields.Clone
			If bWriteHeader Then tcw.WriteHeader()
		End If
		Return tcw
	End Function

	Public Shared Function OpenWriter([file] As String) As TCsvWriter
		Return OpenWriter([file], Nothing, False)
	End Function

	''' <summary>
	''' Création
	''' </summary>
	''' <param name="file">Nom du fichier (ajouté ou créé)</param>
	''' <param name="append">Si false, le fichier est effacé s'il existe</param>
	''' <param name="c">Culture (défaut: en-US)</param>
	''' <param name="listsep">Séparateur de listes</param>
	''' <param name="decsep">Séparateur décimal</param>
	''' <param name="encoding">Encodage des caractères</param>
	Public Sub New([file] As String, _
				   append As Boolean, _
				   c As CultureInfo, _
				   listsep As String, _
				   decsep As String, _
				   encoding As Encoding)

		If c Is Nothing Then c = TConvert.Culture_enUS
		Me.m_ci = c

		' An empty or missing separator falls back to the culture; en-US gives ",".
		If Len(listsep) Then
			Me.m_ListSeparator = listsep
		Else
			Me.m_ListSeparator = c.TextInfo.ListSeparator
		End If

		If Len(decsep) Then
			Me.m_DecimalSeparator = decsep
			If decsep <> c.NumberFormat.NumberDecimalSeparator Then
				Me.m_ci = CType(c.Clone(), CultureInfo)
				Me.m_ci.NumberFormat.NumberDecimalSeparator = decsep
			End If
		Else
			Me.m_DecimalSeparator = c.NumberFormat.NumberDecimalSeparator
		End If

		' Encoding.Default is the system ANSI code page. When append is false, an existing file is
		' overwritten.
		If encoding Is Nothing Then encoding = Encoding.Default
		Me.m_Writer = New StreamWriter([file], append, encoding)
	End Sub

	Public Sub New([file] As String, _
				   append As Boolean, _
				   c As CultureInfo, _
				   listsep As String, _
				   decsep As String)
		Me.New([file], append, c, listsep, decsep, Encoding.Default)
	End Sub

	Public Sub New([file] As String, _
				   append As Boolean, _
				   c As CultureInfo)
		Me.New([file], append, c, String.Empty, String.Empty)
	End Sub

	Public Sub New([file] As String, append As Boolean)
		Me.New([file], append, Nothing)
	End Sub

	Public Sub New([file] As String)
		Me.New([file], False)
	End Sub

	Public Sub Close()
		If Me.m_Writer IsNot Nothing Then
			Me.m_Writer.Close()
			Me.m_Writer = Nothing
		End If
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Close()
	End Sub

	''' <summary>
	''' Formate une valeur comme il convient pour une sortie CSV (suppression des séparateurs de listes,
	''' remplacement des cotes, etc.)
	''' </summary>
	Private Function FormatValue(value As Object, index As Integer) As String
		If value Is Nothing OrElse value Is DBNull.Value Then Return System.String.Empty

		Dim dataType As TypeCode
		' A negative index uses the runtime type of the value instead of the declared field type.
		If m_Fields Is Nothing OrElse index < 0 Then
			dataType = Type.GetTypeCode(value.GetType)
		Else
			dataType = m_Fields(index).DataType
		End If

		Dim s As String
		Select Case dataType
			' CLng turns True into -1 and False into 0, so booleans are written as numbers.
			Case TypeCode.Boolean, TypeCode.SByte, TypeCode.Byte, _
				 TypeCode.Int16, TypeCode.Int32
				s = CLng(value).ToString(Me.m_ci)


			Case TypeCode.UInt16, TypeCode.UInt32, TypeCode.UInt64
				s = Convert.ToUInt64(value).ToString(Me.m_ci)

			' Single and Double keep the significant digits that Decimal gave them (7 and 15), and
			' NaN, infinity and values beyond the Decimal range are written too.
			Case TypeCode.Single
				s = Convert.ToSingle(value).ToString(Me.m_ci)

			Case TypeCode.Double
				s = Convert.ToDouble(value).ToString(Me.m_ci)

			Case TypeCode.Decimal
				s = CDec(value).ToString(Me.m_ci)

			Case TypeCode.DateTime
				s = CDate(value).ToString(Me.m_ci)

			Case TypeCode.Empty, TypeCode.DBNull
				s = System.String.Empty

			Case Else
				s = value.ToString()
		End Select

		If Len(s) = 0 Then Return System.String.Empty

		'Formatage
		s = s.Replace("""", """""") 'Doublement des cotes
		' Quotes are doubled in every value, and the value is wrapped in quotes when it holds
		' the list separator, a line feed or a quote.
		If s.IndexOf(Me.m_ListSeparator) >= 0 OrElse _
		   s.IndexOf(ControlChars.Lf) >= 0 OrElse _
		   s.IndexOf(""""c) >= 0 Then
			s = """" + s + """"
		End If

		Return s

	End Function

	''' <summary>
	''' Formate une valeur comme il convient pour une sortie CSV (suppression des séparateurs de listes,
	''' remplacement des cotes, etc.)
	''' </summary>
	Private Function FormatValue(value As Object) As String
		Return FormatValue(value, -1)
	End Function

	Private Sub InitFields(fields As TDataRecordFields)
		ReDim Preserve m_Fields(fields.Count - 1)
		Dim i As Integer = 0
		For Each fld As TDataRecordFields.Field In fields
			With m_Fields(i)
				.DisplayName = fld.Name
				.DataType = Type.GetTypeCode(fld.FieldType)
			End With
			i += 1
		Next
	End Sub

	Public Sub WriteHeader(values() As Object)
		For ii As Integer = 0 To values.Length - 1
			If ii > 0 Then m_Writer.Write(Me.m_ListSeparator)
			Dim s As String = FormatValue(values(ii))
			' Excel opens a text file whose first cell begins with "ID" as SYLK, so such labels
			' are quoted.
			If s.Length >= 2 AndAlso s.ToUpper.StartsWith("ID") Then
				m_Writer.Write("""" + s + """")
			Else
				m_Writer.Write(s)
			End If
		Next
		m_Writer.WriteLine()
	End Sub

	Private Sub WriteHeader()
		Dim labels(m_Fields.Length - 1) As String
		For ii As Integer = 0 To labels.Length - 1
			labels(ii) = m_Fields(ii).DisplayName
		Next
		WriteHeader(labels)
	End Sub

	''' <summary>
	''' Tableau de valeurs pour un enregistrement et écriture de la ligne
	''' </summary>
	''' <param name="values">Tableau de valeurs</param>
	Public Sub WriteValues(values() As Object, [linePrefix] As String)
		Dim i As Integer = 0
		Dim s As String
		For Each value As Object In values
			If i > 0 Then
				m_Writer.Write(Me.m_ListSeparator)
			ElseIf Len([linePrefix]) > 0 Then
				m_Writer.Write([linePrefix])
			End If
			s = FormatValue(value)
			m_Writer.Write(s)
			i += 1
		Next
		m_Writer.WriteLine()
	End Sub

	Public Sub WriteValues(ByVal values() As Object)
		WriteValues(values, Nothing)
	End Sub

	Private Sub WriteRecord(rec As ITDataRecord)
		' The value buffer is reused and only reallocated when the field count changes.
		If m_RecValues Is Nothing OrElse rec.FieldCount <> m_RecValues.Length Then
			ReDim m_RecValues(rec.FieldCount - 1)
		End If
		rec.GetValues(m_RecValues)
		WriteValues(m_RecValues)
	End Sub

	Public Function WriteReader(ByVal rd As TDataReader) As Integer
		InitFields(New TDataRecordFields(rd))
		WriteHeader()
		Try
			Dim n As Integer = 0
			Do

				Dim rec As TDataRecord = rd.ReadSingleRecord(False)
				If rec Is Nothing Then Exit Do
				WriteRecord(rec)
				n += 1
			Loop
			Return n
		Finally
			' The writer and the reader are closed even on failure, so this instance cannot write
			' again.
			Me.Close()
			If rd IsNot Nothing Then
				rd.Close()
				rd = Nothing
			End If
		End Try
	End Function

	Public Sub WriteRecordCollection(ByVal rc As TDataRecordCollection, fheader As Boolean)
		InitFields(rc.Fields)
		If fheader Then WriteHeader()
		Try
			For Each rec As TDataRecord In rc
				WriteRecord(rec)
			Next
		Finally
			If Me.m_Writer IsNot Nothing Then
				Me.m_Writer.Close()
				Me.m_Writer = Nothing
			End If
		End Try
	End Sub

	Public Sub WriteRecordCollection(ByVal rc As TDataRecordCollection)
		WriteRecordCollection(rc, True)
	End Sub
End Class

Public Class TDataHelper
	''' <summary>
	''' The ordinal of the field named name, matched exactly first, then without regard to case;
	''' -1 when the record has no such field or name is empty, where GetOrdinal may throw.
	''' </summary>
	Public Shared Function FindOrdinal(ByVal rec As IDataRecord, ByVal name As String) As Integer
		If String.IsNullOrEmpty(name) Then Return -1
		For i As Integer = 0 To rec.FieldCount - 1
			If String.Equals(rec.GetName(i), name, StringComparison.Ordinal) Then Return i
		Next
		For i As Integer = 0 To rec.FieldCount - 1
			If String.Equals(rec.GetName(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
		Next
		Return -1
	End Function

	Public Shared Function SortDataTable(table As DataTable, order As String) As DataTable
		' Clone copies only the schema. An empty filter selects every row, in the given order, for
		' example "Name ASC, Id DESC".
		Dim dt As DataTable = table.Clone
		For Each row As DataRow In table.Select("", order)
			dt.ImportRow(row)
		Next
		' Imported rows keep their row state; accepting them leaves the sorted copy with no
		' pending changes.
		dt.AcceptChanges()
		Return dt
	End Function

	''' <summary>
	''' Crée une table de données à partir d'une collection d'enregistrements
	''' </summary>
	Public Shared Function DataTableFromRecordCollection(ByVal rc As TDataRecordCollection) As DataTable
		Dim t As New DataTable
		For Each fld As TDataRecordFields.Field In rc.Fields
			t.Columns.Add(fld.Name, fld.FieldType)
		Next

		Dim fldz, maxi As Integer
		Dim v() As Object
		For Each r As TDataRecord In rc
			' One buffer serves every record; its length comes from the first record. Setting
			' ItemArray copies the values, so reusing it is harmless.
			If v Is Nothing Then
				v = r.GetValues
				maxi = v.Length - 1
			Else
				r.GetValues(v)
			End If

			For fldz = 0 To maxi
				' Nothing in ItemArray does not store a null value in the row, so it becomes
				' DBNull.
				If v(fldz) Is Nothing Then v(fldz) = DBNull.Value
			Next fldz
			Dim row As DataRow = t.NewRow
			row.ItemArray = v
			t.Rows.Add(row)
		Next
		t.AcceptChanges()
		Return t

	End Function

	''' <summary>
	''' Préparer un filtre pour une vue (méthode GetNewView de TFormData)
	''' </summary>
	''' <param name="c">Chaîne à tester, même vide</param>
	''' <param name="sfx">Si true, on ajoute un générique</param>
	''' <returns>Valeur SQL(Préfixe et suffixe génériques)</returns>
	Public Shared Function PrepareViewFilterInClause(ByVal c As String, sfx As Boolean) As String
		'Échappement des crochets
		Dim sb As New StringBuilder(c.Length)
		For Each ch As Char In c
			If ch = "["c OrElse ch = "]"c Then
				sb.Append("["c).Append(ch).Append("]"c)
			Else
				sb.Append(ch)
			End If
		Next
		c = sb.ToString()

		' Nothing throws here; an empty string gives "*", or "**" with sfx.
		Dim l As Integer = c.Length
		Dim pfx, sfx2 As Boolean 'Préfixe, suffixe
		c = c.TrimStart(New Char() {"*", "%"})
		pfx = c.Length <> l
		l = c.Length
		c = c.TrimEnd(New Char() {"*", "%"})
		sfx2 = c.Length <> l
		'Remplacement des génériques
		c = c.Replace("*", "[*]")
		c = c.Replace("%", "[%]")
		' Leading or trailing * or % in the input decide the wildcards; with none, a leading * is
		' always added, plus a trailing one when sfx is set. Example: "*ab%" gives "*ab*", and
		' "a*b" with sfx false gives "*a[*]b".
		If pfx Then
			If sfx2 Then
				c = "*" + c + "*"
			Else
				c = "*" + c
			End If

		Else
			If sfx2 Then
				c += "*"
			Else
				If sfx Then
					c = "*" + c + "*"
				Else
					c = "*" + c
				End If
			End If
		End If

		'Formatter (en conservant les crochets)
		Return sql.SqlFormatter.SqlServer.SqlStr(c)
	End Function
End Class

Public Class TDataReadonlyRecord
	Inherits TDataRecord

	Public Sub New(rec As TDataRecord)
		MyBase.New(rec, False)
	End Sub

	''' <summary>
	''' Derived classes write through SetValueInternal, which calls the base setter and skips this
	''' override.
	''' </summary>
	Protected Overrides Sub SetValue(i As Integer, value As Object)
		Throw New InvalidOperationException("Enregistrement non modifiable")
	End Sub

	Protected Sub SetValueInternal(i As Integer, value As Object)
		MyBase.SetValue(i, value)
	End Sub

	Protected Sub SetValueInternal(name As String, value As Object)
		MyBase.SetValue(Me.GetOrdinal(name), value)
	End Sub

End Class
