' Provides the groundwork shared by record matchers: the constructor resolves both data files, the
' connection and the comparer configuration section, while derived classes implement Run and the
' detailed CompareRecords. Shared helpers build the row query for a data file, open a reader on it
' and size a results array indexed by field id, and the read-only properties expose the m_st
' statistics counters.
Imports trig
Imports trig.sql

Public MustInherit Class DblMatcherBase
    Protected m_param As DblMatcherParameters
    Protected m_file1 As DblDatafile
    Protected m_file2 As DblDatafile
    Protected m_selfidx As Boolean
    Protected m_cn As TDbConnection
    Protected m_sec As DblComparerConfig.SecRecord

    ''' <summary>
    ''' This class never writes these counters; it only exposes five of them through properties.
    ''' </summary>
    Protected m_stIndexBuildTime As Long
    Protected m_stIndexLookupTime As Long
    Protected m_stCompareTime As Long
    Protected m_stCompareCount As Long
    Protected m_stMatchCount As Long
    Protected m_stNormalizeCount As Long
    Protected m_stTokenizeCount As Long
    Protected m_stIndexResultsCountAvg As Double

    Public MustOverride Function Run(ByVal wh As DblWorkerHelper) As List(Of DblMatch)
    Public MustOverride Function CompareRecords( _
        ByVal r1 As ITDataRecord, _
        ByVal r2 As ITDataRecord, _
        ByRef res() As DblComparerResults) As Integer

    Public Shared Function PrepareSelectCmd( _
        ByVal file As DblDatafile, _
        ByVal sortOrder As String, _
        ByVal excludeDuplicates As Boolean, _
        ByVal ids() As Integer) As SqlSelectCommand
        Dim f As DblField
        Dim sw As New SqlWhereStringBuilder(file.Cn.SqlFormatter)
        Dim wor As New SqlWhereStringBuilder(file.Cn.SqlFormatter, " or ")
        Dim cmd As New SqlSelectCommand
        Dim s As String

        cmd.From = file.Table

        If Not String.IsNullOrEmpty(sortOrder) Then
            cmd.OrderBy = sortOrder
        End If

        ' The dedup exclusion applies only once the file has a DdblDate, and it drops each row
        ' whose id has an entry in TableDdbl with rstate equal to DblDedupRecState.Supprimé.
        If excludeDuplicates AndAlso (file.DdblDate <> TDateTime.NullDate) Then
            s = "not exists (select null from {0} where ({0}.id = {1}.id) and ({0}.rstate = {2}))"
            s = String.Format(s, file.TableDdbl, file.Table, CInt(DblDedupRecState.Supprimé))
            sw.Append(s)
        End If

        ' A Nothing or empty ids array adds no id filter, so every row is selected.
        If (Not ids Is Nothing) AndAlso (ids.Length > 0) Then
            s = "id in {0}"
            s = String.Format(s, file.Cn.SqlFormatter.SqlInClause(ids))
            sw.Append(s)
        End If

        'select records having at least a zip/city
        wor.Clear()
        ' The zip and city conditions are joined with or and wrapped in parentheses so they act as
        ' one condition; a field the file lacks is skipped, and with neither field no such filter
        ' is added.
        For Each f In New DblField() {file.ChampCodePostal, file.ChampVille}
            If f Is Nothing Then Continue For
            wor.Append(String.Format("({0} is not null)", f.ColumnName))
        Next
        If Not wor.IsEmpty Then
            sw.Append(String.Format("({0})", wor.ToString))
        End If

        If Not sw.IsEmpty Then
            cmd.Where = sw.ToString
        End If

        Return cmd
    End Function

    Public Shared Function OpenReader(
        ByVal file As DblDatafile,
        ByVal sortOrder As String,
        ByVal excludeDuplicates As Boolean,
        ByVal ids() As Integer) As TDataReader

        Dim cmd As SqlSelectCommand = PrepareSelectCmd(file, sortOrder, excludeDuplicates, ids)
        Return file.Cn.ExecuteReader(cmd.GetSelectCommand())
    End Function

    Public Shared Function CreateResultsArray() As DblComparerResults()
        ' Finds the largest DblFieldId value so the array can be indexed directly by FieldId; a
        ' largest value of 12 gives 13 slots, and a largest value of zero or below gives a single
        ' slot.
        Dim fid As Integer = Integer.MinValue

        For Each v As DblFieldId In [Enum].GetValues(GetType(DblFieldId))
            fid = Math.Max(v, fid)
        Next
        If fid < 0 Then fid = 0
        Return DirectCast( _
            Array.CreateInstance( _
                GetType(DblComparerResults), _
                fid + 1), DblComparerResults())
    End Function

    Protected Sub New(ByVal p As DblMatcherParameters)
        m_param = p
        m_file1 = p.File1
        If m_file1 Is Nothing Then Throw New ArgumentNullException("File1")
        m_file2 = p.File2
        ' Without a second file the matcher compares File1 with itself, and m_selfidx records that
        ' both sides are the same file.
        If m_file2 Is Nothing Then m_file2 = m_file1
        m_cn = m_file1.Cn
        m_selfidx = (m_file2.Id = m_file1.Id)
        Dim la As New DblComparerConfig(m_file1.Projet.Ctrl)
        ' Falls back to the default configuration section when ConfigId has no entry.
        m_sec = la(p.ConfigId)
        If m_sec Is Nothing Then m_sec = la.Default
    End Sub

    Public Function CompareRecords(ByVal r1 As ITDataRecord, ByVal r2 As ITDataRecord) As Integer
        ' Passes Nothing as the results array, so the caller gets only the score.
        Return CompareRecords(r1, r2, Nothing)
    End Function

    Public ReadOnly Property StIndexBuildTime() As Long
        Get
            Return m_stIndexBuildTime
        End Get
    End Property
    Public ReadOnly Property StIndexLookupTime() As Long
        Get
            Return m_stIndexLookupTime
        End Get
    End Property
    Public ReadOnly Property StCompareTime() As Long
        Get
            Return m_stCompareTime
        End Get
    End Property
    Public ReadOnly Property StCompareCount() As Long
        Get
            Return m_stCompareCount
        End Get
    End Property
    Public ReadOnly Property StMatchCount() As Long
        Get
            Return m_stMatchCount
        End Get
    End Property
End Class
