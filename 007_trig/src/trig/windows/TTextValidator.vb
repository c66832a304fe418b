' Converts typed text into a value according to a validation mode and returns whether that worked,
' with the value in outValue. Numbers lose their spaces. Date and time text first goes through the
' TDateTime helpers. When a helper returns empty, dots are swapped for the current culture's
' separator. The text is then parsed with culture-aware conversions. GetDbTypeValidationMode picks
' the mode for a database column type, and VmNone passes any text through unchanged.
Namespace trig.windows
Public Class TTextValidator

    ''' <summary>
    ''' outValue is written only on success or in the pass-through case, so on failure it keeps
    ''' whatever the caller passed in.
    ''' </summary>
    Public Shared Function Validate(ByVal t As String, ByVal vm As TTextValidationMode, ByRef outValue As Object) As Boolean
        Dim d As Date
        Dim p As Integer
        Dim s As String
        Dim s2 As String
        Dim ts As TimeSpan
        Dim ok As Boolean

        Select Case vm
            Case TTextValidationMode.VmDecimal
                ' A dot is accepted as the decimal point in any culture. In a comma culture "1
                ' 234.5" becomes "1 234,5", then "1234,5" once spaces go, and CDec reads 1234.5.
                t = t.Replace(".", System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
                t = t.Replace(" ", "")
                Try
                    outValue = CDec(t)
                    ok = True
                Catch ex As Exception
                    ok = False
                End Try

            Case TTextValidationMode.VmInteger
                t = t.Replace(" ", "")
                Try
                    ' AllowThousands lets the culture's group separator through, so "1,000" in a
                    ' comma-grouping culture yields 1000. Text outside the Integer range throws
                    ' and returns False.
                    outValue = Integer.Parse(t, System.Globalization.NumberStyles.Integer Or System.Globalization.NumberStyles.AllowThousands)
                    ok = True
                Catch ex As Exception
                    ok = False
                End Try

            Case TTextValidationMode.VmDate
                ' The helper's output replaces the text only when it is non-empty; otherwise the
                ' dot-to-separator fallback applies.
                s = TDateTime.PrepareShortDateString(t)
                If Len(s) <> 0 Then
                    t = s
                Else
                    t = t.Replace(".", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
                End If
                Try
                    d = CDate(t)
                    ' Text that parses with a time part, such as a date followed by 10:30, is
                    ' rejected rather than silently losing its time.
                    If d.Date <> d Then
                        ok = False
                    Else
                        outValue = d
                        ok = True
                    End If
                Catch ex As Exception
                    ok = False
                End Try

            Case TTextValidationMode.VmTime
                s = TDateTime.PrepareShortTimeString(t)
                If Len(s) <> 0 Then
                    t = s
                Else
                    t = t.Replace(".", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator)
                End If
                Try
                    ts = TimeSpan.Parse(t)
                    ' Days and fractions of seconds from the TimeSpan are dropped. The result is
                    ' always a Date on 1 January of year 1, the same shape TDefaultValue gives for
                    ' times.
                    outValue = New Date(1, 1, 1, ts.Hours, ts.Minutes, ts.Seconds)
                    ok = True
                Catch ex As Exception
                    ok = False
                End Try

            Case TTextValidationMode.VmDateTime
                ' The text is split at the first space into a date part and a time part. Each part
                ' is normalised with its own separator and rejoined with one space. Text with no
                ' space, or starting with one (p = 0), is treated as date only.
                p = t.IndexOf(" "c)
                If p > 0 Then
                    s = t.Substring(p + 1).Trim()
                    t = t.Substring(0, p).Trim()
                    s2 = TDateTime.PrepareShortDateString(t)
                    If Len(s2) <> 0 Then
                        t = s2
                    Else
                        t = t.Replace(".", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
                    End If
                    s2 = TDateTime.PrepareShortTimeString(s)
                    If Len(s2) <> 0 Then
                        s = s2
                    Else
                        s = s.Replace(".", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.TimeSeparator)
                    End If
                    t = t & " " & s
                Else
                    s = TDateTime.PrepareShortDateString(t)
                    If Len(s) <> 0 Then
                        t = s
                    Else
                        t = t.Replace(".", System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.DateSeparator)
                    End If
                End If
                Try
                    ' Unlike VmDate, a time part is allowed here, and date-only text gives
                    ' midnight.
                    outValue = CDate(t)
                    ok = True
                Catch ex As Exception
                    ok = False
                End Try

            Case Else
                ' VmNone, VmDefault and every other unlisted mode accept any text and return it
                ' unchanged.
                outValue = t
                Return True
        End Select

        Return ok
    End Function

    ''' <summary>
    ''' Unsigned and 64-bit types map to VmInteger, which parses into an Integer, so values outside
    ''' the Integer range fail validation.
    ''' </summary>
    Public Shared Function GetDbTypeValidationMode(ByVal dt As DbType) As TTextValidationMode
        Select Case dt
            Case DbType.Date
                Return TTextValidationMode.VmDate
            Case DbType.DateTime
                Return TTextValidationMode.VmDateTime
            Case DbType.Time
                Return TTextValidationMode.VmTime
            Case DbType.Int16, DbType.Int32, DbType.Int64, DbType.UInt16, DbType.UInt32, DbType.UInt64
                Return TTextValidationMode.VmInteger
            Case DbType.Currency, DbType.Decimal, DbType.Double, DbType.Single, DbType.VarNumeric
                Return TTextValidationMode.VmDecimal
            Case Else
                Return TTextValidationMode.VmNone
        End Select
    End Function
End Class
End Namespace
