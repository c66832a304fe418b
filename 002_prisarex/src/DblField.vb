Imports System.Globalization
Imports System.Text
Imports System.Xml
Imports trig
Imports trig.sql
Imports System.Collections.Generic

''' <summary>
''' Pairs a position with its field info. Data columns are named c{ordinal+1} and initial-value
''' columns c{ordinal+1}i, so ordinal 0 gives "c1" and "c1i".
''' </summary>
Public Class DblField
    Private m_ord As Integer
    Private m_inf As DblFieldInfo

    ''' <summary>
    ''' The ordinal is the list position, and DblFieldInfo.Ordinal is ignored.
    ''' </summary>
    Friend Shared Function CreateStructure(ByVal struct As List(Of DblFieldInfo)) As List(Of DblField)
        Dim i As Integer
        Dim rv As List(Of DblField) = New List(Of DblField)
        For i = 0 To struct.Count - 1
            rv.Add(New DblField(i, struct.Item(i)))
        Next
        Return rv
    End Function

    ''' <summary>
    ''' Build the prisarex internal structure from its XML description
    ''' </summary>
    Friend Shared Function CreateStructure(ByVal descr As String) As List(Of DblField)
        Dim doc As XmlDocument
        doc = New XmlDocument
        ' External entities and DTDs are not resolved while loading.
        doc.XmlResolver = Nothing
        ' A null or empty description yields an empty document, and so an empty list.
        If Not String.IsNullOrEmpty(descr) Then doc.LoadXml(descr)
        Return CreateStructure(doc)
    End Function

    Friend Shared Function CreateStructure(ByVal sdoc As XmlDocument) As List(Of DblField)
        Dim e As XmlElement
        Dim inf As DblFieldInfo
        Dim rv As List(Of DblField)
        Dim i As Integer
        Dim s As String
        rv = New List(Of DblField)
        i = 0
        For Each e In sdoc.SelectNodes("/Fields/Field")
            inf = New DblFieldInfo
            inf.Name = e.GetAttribute("name")
            inf.Text = e.GetAttribute("text")
            ' Missing display text falls back to the field name.
            If String.IsNullOrEmpty(inf.Text) Then inf.Text = inf.Name
            s = e.GetAttribute("fieldId")
            If Not String.IsNullOrEmpty(s) Then inf.FieldId = CInt(TConvert.GetEnumValueFromName(GetType(DblFieldId), s, 0))
            s = e.GetAttribute("type")
            If Not String.IsNullOrEmpty(s) Then
                ' Enum.Parse is case-sensitive and throws on an unknown type name. A missing
                ' type means Text.
                inf.Type = DirectCast(System.Enum.Parse(GetType(DblFieldDatatype), s), DblFieldDatatype)
            Else
                inf.Type = DblFieldDatatype.Text
            End If
            s = e.GetAttribute("length")
            If Not String.IsNullOrEmpty(s) Then inf.Length = Int32.Parse(s, NumberFormatInfo.InvariantInfo)
            s = e.GetAttribute("ordinal")
            If Not String.IsNullOrEmpty(s) Then i = Int32.Parse(s, NumberFormatInfo.InvariantInfo)
            rv.Add(New DblField(i, inf))
            ' The counter moves on after every field. A field without the attribute takes the
            ' number after the previous field.
            i += 1
        Next
        Return rv
    End Function

    Friend Shared Function ToXmlDocument(ByVal struct As IEnumerable(Of DblField)) As XmlDocument
        Dim sdoc As XmlDocument
        sdoc = New XmlDocument
        Dim root As XmlElement
        root = sdoc.CreateElement("Fields")
        sdoc.AppendChild(root)
        Dim e As XmlElement
        For Each ff As DblField In struct
            e = sdoc.CreateElement("Field")
            ' The ordinal is always written, so a document read back by CreateStructure keeps
            ' the same positions.
            e.SetAttribute("ordinal", ff.Ordinal.ToString(NumberFormatInfo.InvariantInfo))
            e.SetAttribute("name", ff.Name)
            e.SetAttribute("text", ff.Text)
            If ff.FieldId <> DblFieldId.Undefined Then
                e.SetAttribute("fieldId", ff.FieldId.ToString()) 'utiliser les noms en invariant culture
            End If
            e.SetAttribute("type", ff.Type.ToString())
            ' A zero length is omitted, and reading it back leaves Length at 0 again.
            If ff.Length <> 0 Then e.SetAttribute("length", ff.Length.ToString(NumberFormatInfo.InvariantInfo))
            sdoc.DocumentElement.AppendChild(e)
        Next
        Return sdoc
    End Function

    ''' <summary>
    ''' Returns Nothing for null or empty input. Otherwise the integer values are joined with
    ''' the invariant list separator ",", so ids 2 and 5 give "2,5". FieldsIdArrayFromString
    ''' reverses this.
    ''' </summary>
    Public Shared Function FieldsIdArrayToString(ByVal ids As DblFieldId()) As String
        Dim sb As New StringBuilder
        If ids Is Nothing OrElse ids.Length = 0 Then Return Nothing
        For Each fid As DblFieldId In ids
            If sb.Length > 0 Then sb.Append(CultureInfo.InvariantCulture.TextInfo.ListSeparator)
            sb.Append(CInt(fid).ToString(CultureInfo.InvariantCulture.NumberFormat))
        Next
        Return sb.ToString()
    End Function

    Public Shared Function FieldsIdArrayFromString(ByVal s As String) As DblFieldId()
        Dim fid As Integer
        If String.IsNullOrEmpty(s) Then Return Nothing
        Dim rv As New List(Of DblFieldId)
        For Each s In s.Split(New String() {CultureInfo.InvariantCulture.TextInfo.ListSeparator}, StringSplitOptions.None)
            ' Parse throws on an empty or non-numeric item, such as the middle one in "2,,5".
            ' Numbers are cast to DblFieldId without a range check.
            fid = Int32.Parse(s, CultureInfo.InvariantCulture.NumberFormat)
            rv.Add(CType(fid, DblFieldId))
        Next
        Return rv.ToArray()
    End Function

    ''' <summary>
    ''' Column names are fixed here. LoadTable writes to the same c{n} names.
    ''' </summary>
    Protected Sub New(ByVal ord As Integer, ByVal inf As DblFieldInfo)
        m_ord = ord
        m_inf = inf
        m_ccol = "c" & (m_ord + 1)
        m_icol = "c" & (m_ord + 1) & "i"
    End Sub

    ''' <summary>
    ''' Leaves the field info empty and both column names Nothing.
    ''' </summary>
    Protected Sub New()
    End Sub

    Public ReadOnly Property Ordinal() As Integer
        Get
            Return m_ord
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return m_inf.Name
        End Get
    End Property

    Public ReadOnly Property Text() As String
        Get
            Return m_inf.Text
        End Get
    End Property

    Private m_ccol As String
    Public ReadOnly Property ColumnName() As String
        Get
            Return m_ccol
        End Get
    End Property

    Private m_icol As String
    Public ReadOnly Property InitColumnName() As String
        Get
            Return m_icol
        End Get
    End Property

    ''' <summary>
    ''' Initialization flags for user-modified fields
    ''' </summary>
    ''' <remarks>
    ''' The same bit number will be used in tables TFile, TProp, TPropAd, etc.<br/>
    ''' To know if a field has been modified by the user, test for this bit being set.<br/>
    ''' To modify the field value without setting the bit, XOR it with the value of this flag.<br/>
    ''' </remarks>
    Public ReadOnly Property FieldId() As DblFieldId
        Get
            Return m_inf.FieldId
        End Get
    End Property

    Public ReadOnly Property Type() As DblFieldDatatype
        Get
            Return m_inf.Type
        End Get
    End Property

    Public ReadOnly Property Length() As Integer
        Get
            Return m_inf.Length
        End Get
    End Property

    ''' <summary>
    ''' Generates the expression to be used in the update for a user-modifiable field
    ''' </summary>
    ''' <remarks>
    ''' result is <paramref name="columnName"/> iif ColumnName(columnName) is null or value of column has the flag
    ''' </remarks>
    Public Function SqlInitFlagsExpr(ByVal columnName As String) As SqlLiteral
        Dim sss As String

        ' The flag is 2^FieldId, so FieldId 3 gives 8. A null column becomes 8, a column
        ' without bit 3 gets 8 added, and a column with it stays as it is. The power is
        ' converted to a Long, so it prints as a plain integer.
        sss = String.Format("IIf({0} is null, {1}, IIf((({0} \ {1}) mod 2) = 0, {0} + {1}, {0}))", columnName, CLng(2 ^ FieldId))
        Return New SqlLiteral(sss)
    End Function

    ''' <summary>
    ''' Generate the condition for a user-settable field (effective value or the initialization value
    ''' </summary>
    ''' <remarks>
    ''' result is initial value iif ColumnValue is null or value of column does not have the flag
    ''' </remarks>
    Public Function SqlUserChangeExpr(ByVal fmt As SqlFormatter, ByVal initv As Object) As SqlLiteral
        Dim sss As String
        ' Tests the field's bit in in_fields. When in_fields is null or the bit is clear, the
        ' literal initv is used; otherwise the column InitColumnName is used. With FieldId 2
        ' and ordinal 0, in_fields 4 picks "c1i" and in_fields 3 picks initv.
        sss = "IIf(({0} is null) or ((({0} \ {1}) mod 2) = 0), {3}, {2})"
        sss = String.Format(sss, "in_fields", CLng(2 ^ m_inf.FieldId), InitColumnName, fmt.SqlObj(initv))
        Return New SqlLiteral(sss)
    End Function
End Class

''' <summary>
''' DblField takes its ordinal from its own constructor, not from Ordinal here. This constructor
''' leaves Ordinal, Type and Length at their defaults.
''' </summary>
Public Structure DblFieldInfo
    Public Name As String
    Public Text As String
    Public Ordinal As Integer
    Public FieldId As DblFieldId
    Public Type As DblFieldDatatype
    Public Length As Integer
    Public Sub New(ByVal name As String, ByVal text As String, ByVal fieldId As DblFieldId)
        Me.Name = name
        Me.Text = text
        Me.FieldId = fieldId
    End Sub
End Structure
