''' <summary>
''' Describes where matcher records come from: the data file that supplies the file id and key
''' field, the position of the key among a record's values, and the reader column ordinals used when
''' records are built.
''' </summary>
Public Class DblMatcherSource
    Private m_mr As DblMatcherBase
    Private m_file As DblDatafile
    Private m_f1 As Boolean
    Private m_keyidx As Integer
    Private m_ord() As Integer

    Public Sub New(ByVal mr As DblMatcherBase, ByVal file As DblDatafile, ByVal f1 As Boolean, ByVal keyFieldIndex As Integer)
        m_mr = mr
        m_file = file
        m_f1 = f1
        m_keyidx = keyFieldIndex
    End Sub

    ''' <summary>
    ''' These must be set before records are built from this source, because DblMatcherRecord.Init
    ''' reads them.
    ''' </summary>
    Friend Sub SetOrdinals(ByVal ord() As Integer)
        m_ord = ord
    End Sub

    Public ReadOnly Property FileId() As Integer
        Get
            Return m_file.Id
        End Get
    End Property

    Public ReadOnly Property KeyField() As DblField
        Get
            Return m_file.KeyField
        End Get
    End Property

    Public ReadOnly Property KeyFieldIndex() As Integer
        Get
            Return m_keyidx
        End Get
    End Property

    Friend ReadOnly Property Ordinals() As Integer()
        Get
            Return m_ord
        End Get
    End Property
End Class
