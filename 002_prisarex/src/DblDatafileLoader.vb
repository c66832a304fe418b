' Builds a database table from a CSV, tab-delimited or Excel file. LireStructure lists each usable
' source with its columns and record count, and ImportFile does the load. ImportFile runs three
' steps in order on one reader. ReadFileStructure scans every record to fix a type and length per
' mapped field, CreateTable turns that list into a new table, and LoadData hands the reader and
' parameters to the database layer. The field list in the parameters is rewritten in place and is
' read by both later steps, so its order decides the column names.
Imports trig
Imports trig.sql
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions

Public Class DblDatafileLoader

  Private Shared Sub Trace(ByVal msg As String, ByVal ParamArray args As Object())
    DblController.Trace.WriteLine(String.Format("[dbldr]: {0}", String.Format(msg, args)))
  End Sub

  ''' <summary>
  ''' Errors on one source are logged and that source is skipped, so one unreadable sheet does not
  ''' hide the others. Sources with no columns or no records are left out. The reader is disposed
  ''' even if listing the sources fails.
  ''' </summary>
  Public Shared Function LireStructure(ByVal file As String) As List(Of DblDatafileLoaderStruct)
    Dim s As New List(Of DblDatafileLoaderStruct)
    Dim rd As New DblDatafileLoaderReader(file)
    Dim n As Integer
    Try
    For Each src As String In rd.GetAvailableSources()
      Try
        rd.OpenSource(src)
        Dim l As New List(Of String)
        Dim t As DataTable = rd.ReadStructure()
        For Each c As DataColumn In t.Columns
          l.Add(c.ColumnName)
        Next
        If l.Count > 0 Then
          n = rd.CountRecords()
          If n > 0 Then
            s.Add(New DblDatafileLoaderStruct(src, l, n))
          End If
        End If
      Catch ex as Exception
        TLog.LogWrite(ex)
      End Try
    Next src
    Finally
      rd.Dispose()
    End Try
    Return s
  End Function

  Private m_prj As DblProjet
  Private m_wh As DblWorkerHelper

  Public Sub New(ByVal prj as DblProjet, ByVal wh as DblWorkerHelper)
    m_prj = prj
    m_wh = wh
  End Sub

  ''' <summary>
  ''' Returns the record count from the database load. The reader is disposed whatever happens,
  ''' which removes the temporary copy made for text files.
  ''' </summary>
  Public Function ImportFile(ByVal p as DblDatafileLoaderParameters, ByVal table As String) As Integer
    Dim rd As New DblDatafileLoaderReader(p.file)
    Try
      Me.ReadFileStructure(p, rd)
      Me.CreateTable(table, p.struct)
      Return Me.LoadData(p, rd, table)
    Finally
      rd.Dispose()
    End Try
  End Function

  Private Function LoadData(ByVal p as DblDatafileLoaderParameters, ByVal rd as DblDatafileLoaderReader, ByVal table as String) As Integer
    Trace(">LoadData_rd")
    ' Elapsed milliseconds from TickCount are reported in seconds to one decimal, e.g. 2345 ms
    ' gives 2.3 s.
    Dim t0 as Integer = Environment.TickCount
    Dim count as Integer = m_prj.Db.LoadTable(p, rd, table)
    t0 = Environment.TickCount - t0

    Trace("<LoadData_rd - records={0}; time={1} s", count, Math.Round(t0 / 1000.0, 1))
    return count
  End Function

  Private Sub CreateTable(ByVal table as String, ByVal struct As List(Of DblFieldInfo))
    Dim tableFields As New List(Of DblDbFieldDef)
    Dim fld As DblDbFieldDef
    Dim s As String
    ' Two passes give each field two columns of the same type: first c1..cN, then c1i..cNi. With
    ' three fields that gives c1, c2, c3, c1i, c2i, c3i. The number is the field's position in the
    ' list, so an inserted Cedex entry shifts every column after it.
    For imex As Integer = 0 To 1
      For i As Integer = 0 To struct.Count - 1
        Dim f as DblFieldInfo = struct(i)
        If imex = 1 Then
          s = String.Format("c{0}i", i + 1)
        Else
          s = String.Format("c{0}", i + 1)
        End If
        If f.Type = DblFieldDatatype.DateTime Then
          fld = New DblDbFieldDef(s, System.TypeCode.DateTime, True)
        ElseIf f.Type = DblFieldDatatype.Double Then
          fld = New DblDbFieldDef(s, System.TypeCode.Double, True)
        ElseIf f.Type = DblFieldDatatype.Integer Then
          ' Integer fields get Decimal columns.
          fld = New DblDbFieldDef(s, System.TypeCode.Decimal, True)
        Else' texte par défaut
          fld = New DblDbFieldDef(s, System.TypeCode.String, True, f.Length)
        End If
        tableFields.Add(fld)
      Next i
    Next imex

    ' Bookkeeping columns that DblDatafileUpdater fills when rows change.
    tableFields.Add(New DblDbFieldDef("updated_on", TypeCode.DateTime, True))
    tableFields.Add(New DblDbFieldDef("in_fields", TypeCode.Int32, True))
    tableFields.Add(New DblDbFieldDef("uc_fields", TypeCode.Int32, True))
    tableFields.Add(New DblDbFieldDef("uc_date", TypeCode.DateTime, True))
    ' An existing table of this name is dropped first, so an import replaces earlier data.
    m_prj.Db.DropTables(table, True)
    m_prj.Db.CreateTableWithId(table, tableFields)
  End Sub

  Private Sub ReadFileStructure(ByVal p as DblDatafileLoaderParameters, ByVal rd as DblDatafileLoaderReader)

    Dim newtype As DblFieldDatatype
    Dim f As DblFieldInfo
    Dim i As Integer
    Dim fldsz As Integer
    Dim r As TDataRecord

    ' An empty data source means the first source, which for a text file is the only one.
    Dim src As String = p.datasource

    If String.IsNullOrEmpty(src) Then
      src = rd.GetAvailableSources()(0)
    End If

    rd.OpenSource(src)

    ' At least one non-empty record is required, and every mapped field must name a column in it;
    ' otherwise an exception carrying a message key is thrown.
    r = rd.ReadNextRecord(True)
    If r Is Nothing Then
      Throw New Exception("File.Loader.EmptySource")
    End If

    For i = 0 To p.struct.Count - 1
      f = p.struct(i)
      If r.GetOrdinal(f.Name) < 0 Then
        Throw New Exception("File.Loader.FieldNotFound:" & f.Name)
      End If
      f.Type = DblFieldDatatype.Undefined
      f.Length = 0
      p.struct(i) = f
    Next i

    SetupDataTypes(rd, r, p.struct)

    ' With imex, every non-text field becomes Text of length 50, and fields already Text keep
    ' their measured length.
    If p.imex Then
      For i = 0 To p.struct.Count - 1
        f = p.struct(i)
        If f.Type <> DblFieldDatatype.Text Then
          f.Type = DblFieldDatatype.Text
          f.Length = 50
        End If
        p.struct(i) = f
      Next
    End If

    ' on doit forcer certains champs en texte
    For i = 0 To p.struct.Count - 1
      ' Fields whose values were all empty become Text only when their id is listed, because Case
      ' Else resets newtype. Postal codes always become Text. Listed ids also get a minimum
      ' length, e.g. a Prénom field with longest value 12 gets 30, one with 40 keeps 40.
      f = p.struct(i)
      If f.Type = DblFieldDatatype.Undefined Then
        newtype = DblFieldDatatype.Text
      Else
        newtype = DblFieldDatatype.Undefined
      End If
      Select Case (f.FieldId)
      Case DblFieldId.Civilité
        fldsz = 20
      Case DblFieldId.Prénom
        fldsz = 30
      Case DblFieldId.Nom, DblFieldId.Adr1, DblFieldId.Adr2, DblFieldId.Adr3, _
        DblFieldId.Ville, DblFieldId.Pays
        fldsz = 50
      Case DblFieldId.CodePostal
        fldsz = 10
        newtype = DblFieldDatatype.Text
      Case Else
        fldsz = 0
        newtype = DblFieldDatatype.Undefined
      End Select
      If fldsz > 0 Then
        f.Length = Math.Max(f.Length, fldsz)
      End If
      If newtype <> DblFieldDatatype.Undefined Then
        f.Type = newtype
      End If
      p.struct(i) = f
    Next
    ' Runs last, so the added Cedex field is not touched by the type and length rules above.
    AddRelatedFields(p.struct)
  End Sub

  ''' <summary>
  ''' Needs r to be the first record already read, not Nothing. Types only widen. Undefined becomes
  ''' DateTime, Integer or Double from the first non-empty value; Integer can become Double or Text;
  ''' Double or DateTime can become Text. Text stays Text while its length follows the longest
  ''' value. Example: values "12", "1e3" and "abcd" give Integer, then Double, then Text of length
  ''' 4.
  ''' </summary>
  Private Sub SetupDataTypes(ByVal rd As DblDatafileLoaderReader, ByVal r As TDataRecord, ByVal struct As List(Of DblFieldInfo))
    Dim v As DateTime
    Dim vd As Double
    Dim vi As Integer
    Dim vb As Boolean
    Dim s As String

    Do
      For i As Integer = 0 To struct.Count - 1
        Dim f As DblFieldInfo = struct(i)
        Dim newtype As DblFieldDatatype

        ' la suite basée sur une prévision du type de données

        s = r.GetString(f.Ordinal)
        newtype = f.Type
        If newtype = DblFieldDatatype.Undefined Then
          If String.IsNullOrEmpty(s) Then
            newtype = DblFieldDatatype.Undefined
          ElseIf DateTime.TryParse(s, v) AndAlso Not TDateTime.Iso8601Regex.Match(s).Success Then
            newtype = DblFieldDatatype.DateTime
          ElseIf Integer.TryParse(s, vi) Then
            newtype = DblFieldDatatype.Integer
          ElseIf Boolean.TryParse(s, vb) Then
            newtype = DblFieldDatatype.Integer
          ElseIf Double.TryParse(s, vd) Then
            newtype = DblFieldDatatype.Double
          Else
            newtype = DblFieldDatatype.Text
          End If
        Else
          If Not String.IsNullOrEmpty(s) Then
            If f.Type = DblFieldDatatype.DateTime Then
              If Not DateTime.TryParse(s, v) Then
                newtype = DblFieldDatatype.Text
              End If
            ElseIf f.Type = DblFieldDatatype.Double Then
              If Not Double.TryParse(s, vd) Then
                newtype = DblFieldDatatype.Text
              End If
            ElseIf f.Type = DblFieldDatatype.Integer Then
              If Not Integer.TryParse(s, vi) AndAlso Not Boolean.TryParse(s, vb) Then
                If Double.TryParse(s, vd) Then
                  newtype = DblFieldDatatype.Double
                Else
                  newtype = DblFieldDatatype.Text
                End If
              End If
            End If
          End If
        End If

        ' An empty value in an untyped field leaves it Undefined, so a later non-empty value still
        ' decides its type.
        If newtype <> DblFieldDatatype.Undefined Then
          f.Type = newtype
          If newtype = DblFieldDatatype.Text AndAlso s IsNot Nothing Then
            f.Length = Math.Max(f.Length, s.Length)
          End If
        End If

        struct(i) = f

      Next i
      r = rd.ReadNextRecord(True)
    Loop While (r IsNot Nothing)
  End Sub

  ''' <summary>
  ''' When a Ville field exists without a Cedex one, a Text(30) Cedex is inserted right after it,
  ''' with Ordinal -1 and no column name.
  ''' </summary>
  Private Sub AddRelatedFields(ByVal struct As List(Of DblFieldInfo))
    Dim idxv As Integer = -1
    Dim idxc As Integer = -1
    Dim i As Integer
    For i = 0 To struct.Count - 1
      Dim f As DblFieldInfo = struct(i)
      If f.FieldId = DblFieldId.Ville Then
        idxv = i
      End If
      If f.FieldId = DblFieldId.Cedex Then
        idxc = i
      End If
    Next

    If idxv >= 0 AndAlso idxc < 0 Then
      Dim fi As New DblFieldInfo()
      fi.FieldId = DblFieldId.Cedex
      fi.Type = DblFieldDatatype.Text
      fi.Length = 30
      fi.Text = NameOf(DblFieldId.Cedex)
      fi.Name = String.Empty
      fi.Ordinal = -1
      struct.Insert(idxv + 1, fi)
    End If
  End Sub

  Friend Sub EnregistrerAssociations(ByVal struct As IEnumerable(Of DblField))
    ' Names are compared ignoring case under the current culture, so names that differ only in
    ' case collapse into one entry and the last one wins. Fields without an id or a name are
    ' skipped, and the mapping is saved straight after.
    Dim d As New Dictionary(Of String, DblFieldId)(StringComparer.CurrentCultureIgnoreCase)
    For Each f As DblField In struct
      If Not f.FieldId = DblFieldId.Undefined AndAlso Not String.IsNullOrEmpty(f.Name) Then
        d(f.Name) = f.FieldId
      End If
    Next

    m_prj.FieldMapper.AssociateFields(d)
    m_prj.FieldMapper.Save()
  End Sub

End Class
