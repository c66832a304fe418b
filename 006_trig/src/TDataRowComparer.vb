''' <summary>
''' Orders DataRow objects for IComparer sorts by comparing the listed columns in turn with
''' TDBNullComparer.Default. It returns the first nonzero result, or 0 when all listed columns
''' compare equal or the list is empty.
''' </summary>
Public Class TDataRowComparer
    Implements IComparer

    Private m_fields() As String

    Public Sub New(ByVal compareFields() As String)
        m_fields = compareFields
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim drx As DataRow = CType(x, DataRow)
        Dim dry As DataRow = CType(y, DataRow)
        Dim v As Integer

        For Each fld As String In m_fields
            v = TDBNullComparer.Default.Compare(drx(fld), dry(fld))
            If v <> 0 Then Return v
        Next
        Return 0
    End Function

End Class
