''' <summary>
''' A date value that can be passed around as an object (Nothing meaning "no date"), with the
''' shared date helpers of the library: the NullDate sentinel, ISO 8601 text and the preparation
''' of short typed input.
''' </summary>
Public Class TDateTime

    ''' <summary>The "no date" sentinel.</summary>
    Public Shared ReadOnly NullDate As Date = Date.MinValue

    Public Shared ReadOnly Iso8601Regex As New Regex("^\s*\d{4}-\d{2}-\d{2}([T ]\d{2}:\d{2}(:\d{2}(\.\d+)?)?)?(Z|[+-]\d{2}:?\d{2})?\s*$")

    Private ReadOnly m_Date As Date

    Public Sub New(ByVal d As Date)
        m_Date = d
    End Sub

    Public ReadOnly Property [Date]() As Date
        Get
            Return m_Date
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return m_Date.ToString()
    End Function

    Public Shared Function ToISO8601String(ByVal d As Date) As String
        If d = d.Date Then Return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Return d.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Nothing when the text is not a date (ISO 8601 or the current culture).</summary>
    Public Shared Function Parse(ByVal s As String) As TDateTime
        Dim d As Date
        If s Is Nothing Then Return Nothing
        If Iso8601Regex.IsMatch(s) AndAlso Date.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return New TDateTime(d)
        If Date.TryParse(s, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return New TDateTime(d)
        Return Nothing
    End Function

    ''' <summary>
    ''' Orders the bounds of an interval. NullDate stands for an open end and is left in place.
    ''' </summary>
    Public Shared Sub PrepareInterval(ByRef d1 As Date, ByRef d2 As Date)
        If d1 <> NullDate AndAlso d2 <> NullDate AndAlso d2 < d1 Then
            Dim t As Date = d1
            d1 = d2
            d2 = t
        End If
    End Sub

    ''' <summary>
    ''' Typed digits only (ddMM, ddMMyy or ddMMyyyy) become a date in the current culture's short
    ''' format; "" for any other input.
    ''' </summary>
    Public Shared Function PrepareShortDateString(ByVal s As String) As String
        If s Is Nothing Then Return ""
        s = s.Trim()
        If Not Regex.IsMatch(s, "^(\d{4}|\d{6}|\d{8})$") Then Return ""
        Dim year As Integer = Today.Year
        If s.Length = 6 Then year = CultureInfo.CurrentCulture.Calendar.ToFourDigitYear(CInt(s.Substring(4)))
        If s.Length = 8 Then year = CInt(s.Substring(4))
        Dim d As Date
        Dim text As String = s.Substring(0, 2) & "/" & s.Substring(2, 2) & "/" & year.ToString("0000")
        If Not Date.TryParseExact(text, "dd/MM/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return ""
        Return d.ToShortDateString()
    End Function

    ''' <summary>
    ''' Typed digits only (H, HH, HMM, HHMM or HHMMSS) become a time with the current culture's
    ''' separator; "" for any other input.
    ''' </summary>
    Public Shared Function PrepareShortTimeString(ByVal s As String) As String
        If s Is Nothing Then Return ""
        s = s.Trim()
        If Not Regex.IsMatch(s, "^\d{1,4}$|^\d{6}$") Then Return ""
        Dim sep As String = CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator
        If s.Length <= 2 Then Return s & sep & "00"
        If s.Length = 6 Then Return s.Substring(0, 2) & sep & s.Substring(2, 2) & sep & s.Substring(4)
        Return s.Substring(0, s.Length - 2) & sep & s.Substring(s.Length - 2)
    End Function

End Class
