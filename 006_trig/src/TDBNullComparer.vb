''' <summary>
''' Compares field values as Comparer.Default does, but accepts Nothing and DBNull: both are
''' equal to each other and sort before any other value.
''' </summary>
Public Class TDBNullComparer
    Implements IComparer

    Public Shared ReadOnly [Default] As New TDBNullComparer()

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim xNull As Boolean = x Is Nothing OrElse TypeOf x Is DBNull
        Dim yNull As Boolean = y Is Nothing OrElse TypeOf y Is DBNull
        If xNull OrElse yNull Then Return If(xNull, 0, 1) - If(yNull, 0, 1)
        Return Comparer.Default.Compare(x, y)
    End Function

End Class
