' List item built from a data record; value is the field named by the owner's TValueField, text
' the record formatted with its TFormatString.
Imports trig
Namespace trig.windows
Public Class TListRecord
    Inherits TListItem

    Private m_rec As TDataRecord

    Friend Sub New(ByVal plst As TListRecordCollection, ByVal r As TDataRecord)
        MyBase.New(r.Item(plst.TValueField), TString.FormatDataRecord(plst.TFormatString, r))
        m_rec = r
    End Sub

    Public ReadOnly Property Record() As TDataRecord
        Get
            Return m_rec
        End Get
    End Property

End Class
End Namespace
