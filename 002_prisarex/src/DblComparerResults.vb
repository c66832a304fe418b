''' <summary>
''' Holds one field comparison's outcome, with the field, both raw values, distance, score and
''' weight; Clear resets every member.
''' </summary>
Public Structure DblComparerResults
    Public field As DblField
    Public v1 As String
    Public v2 As String
    Public distance As Integer
    Public score As Double
    Public weight As Double

    Public Sub Clear()
        field = Nothing
        v1 = Nothing
        v2 = Nothing
        distance = 0
        score = 0
        weight = 0
    End Sub
End Structure
