' Bundles the settings of a match between two data files: sort order, minimum score, fields to
' compare, record limits and threads ratio.
Imports trig.extensions


Public Structure DblMatcherParameters
    Public File1 As DblDatafile
    Public File1SortOrder As String
    Public File2 As DblDatafile
    Public ScoreMin As Integer
    Public IgnoreDuplicates As Boolean
    Public PerfIndex As Integer
    Public ConfigId As String
    Public IncludeIds As Integer()
    Public Fields As DblFieldId()
    Public MaxRecords As Integer
    Public IndexMaxRecords As Integer
    Public ThreadsRatio As Double
End Structure
