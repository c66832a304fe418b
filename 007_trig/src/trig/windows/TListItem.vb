Imports trig
Namespace trig.windows
''' <summary>
''' List entry holding a value and its text. It can also read column text from a data record or an
''' array value.
''' </summary>
Public Class TListItem
    Inherits TNamedValue

    Protected m_DataRecord As IDataRecord


    ''' <summary>
    ''' Shadows the TNamedValue lookups. The CType throws InvalidCastException if the match is not a
    ''' TListItem.
    ''' </summary>
    Public Shared Shadows Function FindItemByValue(ByVal items As ICollection, ByVal value As String, ByVal ignoreCase As Boolean) As TListItem
        Return CType(TNamedValue.FindItemByValue(items, value, ignoreCase), TListItem)
    End Function

    Public Shared Shadows Function FindItemByValue(ByVal items As ICollection, ByVal value As String) As TListItem
        Return FindItemByValue(items, value, False)
    End Function

    Public Shared Shadows Function FindItemByValue(ByVal items As ICollection, ByVal value As Integer) As TListItem
        Return CType(TNamedValue.FindItemByValue(items, value), TListItem)
    End Function

    Public Shared Shadows Function FindItemByRef(ByVal items As ICollection, ByVal value As Object) As TListItem
        Return CType(TNamedValue.FindItemByRef(items, value), TListItem)
    End Function


    Public Sub New(ByVal value As Object, ByVal text As String)
        MyBase.new(value, text)
    End Sub

    Public Sub New(ByVal value As Object)
        MyBase.new(value)
    End Sub

    ''' <summary>
    ''' Lets TListItemCollection rename its null item after construction.
    ''' </summary>
    Friend Sub SetText(ByVal t As String)
        m_Text = t
    End Sub

    '   By default the Item takes its Text and Value from
    '       -   direct value (eg for enumerations)
    '       -   direct text (strings)
    '           In this case, the text must not be read from
    '           The item but for the n=1 column from the item.
    '           In order to allow the callin object to know if
    '           it has to refer to item.text instead of item
    '           if will pass the total number of columns. If another
    '           column is refered then the property SubitemText(1) instead of SubitemText(0)
    '           is refered.
    '       -   mappings.
    Default Public Overridable ReadOnly Property SubitemText(ByVal colIndex As Integer, ByVal col As TColumn, ByVal columns As TColumnList) As String
        Get
            Dim obj As Object
            ' Sources in order of priority: data record, array value, then the plain value and
            ' text.
            If m_DataRecord IsNot Nothing Then
                ' MappingName wins over MappingIndex. If neither is set, obj stays Nothing and the
                ' result is "".
                If Len(col.MappingName) Then
                    obj = m_DataRecord.Item(col.MappingName)
                ElseIf col.MappingIndex >= 0 Then
                    obj = m_DataRecord.Item(col.MappingIndex)
                End If
            ElseIf TypeOf m_Value Is Array Then
                Dim pArr As Array
                pArr = m_Value
                ' A MappingIndex past the end of the array yields "".
                If col.MappingIndex >= 0 AndAlso pArr.Length > col.MappingIndex Then obj = pArr.GetValue(col.MappingIndex)
            ElseIf colIndex = 0 Then
                '   Projection of value and text information on the column
                ' if no additional info than the actual text is there or
                ' if no additional column.
                If columns Is Nothing OrElse columns.Count <= 1 Then obj = ToString() Else obj = m_Value
            ElseIf colIndex = 1 Then
                obj = ToString()
            End If
            If obj Is Nothing Then Return String.Empty
            If Len(col.TextFormatString) Then
                ' For example, format "{0:N2}" with 3.5 gives "3.50" under a culture that uses a
                ' period as decimal separator.
                Return String.Format(col.TextFormatString, obj)
            Else
                Return obj.ToString
            End If
        End Get
    End Property

End Class
End Namespace
