' Orders IDataRecord objects by a list of field names, comparing each pair of values with
' TDBNullComparer.Default and returning the first nonzero result, so later fields only settle
' ties.
Imports System
Imports System.Collections
Imports System.Data

Public Class TDataRecordComparer
    Implements IComparer

    ''' <summary>
    ''' Field names in priority order.
    ''' </summary>
    Private m_fields() As String

    Public Sub New(ByVal compareFields() As String)
        Me.m_fields = compareFields
    End Sub

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim recordX As IDataRecord = CType(x, IDataRecord)
        Dim recordY As IDataRecord = CType(y, IDataRecord)
        Dim field As String
        Dim res As Integer

        For Each field In Me.m_fields
            res = TDBNullComparer.Default.Compare(recordX.Item(field), recordY.Item(field))
            If res Then Return res
        Next

        Return 0
    End Function
End Class
