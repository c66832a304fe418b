' Lenient conversions that return success as a Boolean and the result through ByRef. They handle
' integers from strings with spaces removed, decimals that accept '.', dates parsed first in the
' current culture and then in Culture_enUS, and enum values looked up by name ignoring case, with
' a default. TDateRange stores a pair of dates that SetDates puts in order.
Imports System.Globalization

Public Class TConvert
    Public Shared Culture_enUS As New System.Globalization.CultureInfo(1033)
    Public Shared Function ToInteger(ByVal v As Object, ByRef outInteger As Integer) As Boolean
        If TypeOf (v) Is String Then
            Dim s As String = CType(v, String)
            ' Spaces are removed first, so "1 234" becomes 1234, and TString.IsInteger must accept
            ' the result before CType runs.
            s = s.Replace(" ", "")
            If Not TString.IsInteger(s) Then Return False
            outInteger = CType(s, Integer)
            Return True
        End If
        ' Values that are not strings go through CType; a Double 2.5 rounds to even, giving 2, and
        ' Nothing gives 0 with True.
        Try
            outInteger = CType(v, Integer)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function ToDecimal(ByVal v As Object, ByRef outDecimal As Decimal) As Boolean
        If TypeOf (v) Is String Then
            Dim s As String = CType(v, String)
            ' In a culture whose decimal separator is a comma, "1.5" becomes "1,5" and converts to
            ' 1.5.
            s = s.Replace(".", NumberFormatInfo.CurrentInfo.NumberDecimalSeparator)
            v = s
        End If
        Try
            outDecimal = CType(v, Decimal)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing gives NullDate and False. A format error in the current culture leads to a second
    ''' attempt with Culture_enUS.
    ''' </summary>
    Public Shared Function StringToDate(ByVal s As String, ByRef outDate As Date) As Boolean
        Try
            outDate = Date.Parse(s)
            Return True
        Catch ex As System.ArgumentNullException
            outDate = TDateTime.NullDate
            Return False
        Catch ex As System.FormatException
            'Réessayer en force US
        End Try
        Try
            outDate = Date.Parse(s, Culture_enUS)
            Return True
        Catch ex As System.FormatException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Compares each enum name ignoring case. With no match, defaultValue comes back as a boxed
    ''' Integer rather than an enum value, so callers must convert it.
    ''' </summary>
    Public Shared Function GetEnumValueFromName(ByVal etype As Type, ByVal name As String, ByVal defaultValue As Integer) As Object
        Dim values() As String = System.Enum.GetNames(etype)
        Dim s As String
        For Each s In values
            If 0 = [String].Compare(s, name, True) Then
                Return System.Enum.Parse(etype, s, True)
            End If
        Next
        Return defaultValue
    End Function

    Public Shared Function GetEnumValueFromName(ByVal etype As Type, ByVal name As String) As Object
        Return GetEnumValueFromName(etype, name, 0)
    End Function
End Class

Public Structure TDateRange
    Public Start As Date
    Public [End] As Date

    Public Sub SetDates(ByVal _start As Date, ByVal _end As Date)
        ' Swaps only when both dates differ from NullDate and End comes before Start. A range
        ' missing one side is stored exactly as given.
        If _end < _start And _start <> TDateTime.NullDate AndAlso _end <> TDateTime.NullDate Then
            Start = _end
            [End] = _start
        Else
            Start = _start
            [End] = _end
        End If
    End Sub
End Structure
