' Builds one TListRecord per record of a TDataRecordCollection, optionally sorted with
' ArrayList.Sort's default comparer before the items are stored.
Imports trig
Namespace trig.windows
Public Class TListRecordCollection
    Inherits TListItemCollection

    Private m_fmts As String
    Private m_vfld As String

    Public Sub New(ByVal rc As TDataRecordCollection, ByVal formatString As String, ByVal valueField As String, ByVal sort As Boolean)
        MyBase.New()
        Dim rec As TDataRecord
        Dim lst As New ArrayList
        ' Format string and value field are stored first because each TListRecord constructor
        ' reads them through Me.
        m_fmts = formatString
        m_vfld = valueField
        For Each rec In rc
            lst.Add(New TListRecord(Me, rec))
        Next
        If sort Then lst.Sort()
        MyBase.InitArray(lst)
    End Sub

    Friend ReadOnly Property TFormatString() As String
        Get
            Return m_fmts
        End Get
    End Property

    Public ReadOnly Property TValueField() As String
        Get
            Return m_vfld
        End Get
    End Property

End Class
End Namespace
