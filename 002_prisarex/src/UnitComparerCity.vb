' Compares postcode and town together. Create builds this comparer only when both files have both
' fields. If either file has neither field it yields Nothing; otherwise it falls back to a pooled
' UnitComparer over the fields found. Compare scores town and postcode separately and returns
' postcode first, town second.
Partial Public Class UnitComparerCity
    Inherits UnitComparer

    Public Shared Shadows Function Create(f1 As DblDatafile, f2 As DblDatafile) As UnitComparer
        Dim f1_cp As DblField = f1(DblFieldId.CodePostal)
        Dim f1_v As DblField = f1(DblFieldId.Ville)
        Dim f2_cp As DblField = f2(DblFieldId.CodePostal)
        Dim f2_v As DblField = f2(DblFieldId.Ville)
        If (f1_cp IsNot Nothing AndAlso f1_v IsNot Nothing AndAlso f2_cp IsNot Nothing AndAlso f2_v IsNot Nothing) Then
            Return New UnitComparerCity(f1_cp, f1_v, f2_cp, f2_v)
        End If
        If f1_cp Is Nothing AndAlso f1_v Is Nothing Then Return Nothing
        If f2_cp Is Nothing AndAlso f2_v Is Nothing Then Return Nothing
        Return UnitComparer.Create(f1, f2, New DblFieldId() {DblFieldId.CodePostal, DblFieldId.Ville}, True)
    End Function

    ''' <summary>
    ''' The town is position 0 and the postcode position 1 on both sides.
    ''' </summary>
    Public Sub New(f1_cp As DblField, f1_v As DblField, f2_cp As DblField, f2_v As DblField)
        MyBase.New(New DblField() {f1_v, f1_cp}, New DblField() {f2_v, f2_cp}, True)
    End Sub

    Public Overrides Function Compare(cmp As DblComparer, i1 As DblMatcherRecord, i2 As DblMatcherRecord) As DblComparerResults()
        Dim rv As DblComparerResults = Compare1(cmp, i1, i2, 0)
        Dim rc As DblComparerResults = Compare1(cmp, i1, i2, 1)
        ' An exact town match forgives a differing postcode: with town distance 0 and postcode
        ' distance 2, the postcode result becomes distance 0 and score 90.
        If rv.distance = 0 AndAlso rc.distance > 0 Then
            rc.distance = 0 : rc.score = 90
        End If
        Return New DblComparerResults() {rc, rv}
    End Function

End Class
