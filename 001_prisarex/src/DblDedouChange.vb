''' <summary>
''' Holds one change entry (an id, a DblDedouChangeType, a date and a description), whose values the
''' constructor stores exactly as passed, without checks or copying, and which read-only properties
''' expose, so the values stay fixed after construction.
''' </summary>
Public Class DblDedouChange
    Private m_id As Integer
    Private m_type As DblDedouChangeType
    Private m_date As Date
    Private m_descr As String

    Public Sub New(ByVal id As Integer, ByVal type As DblDedouChangeType, ByVal [date] As Date, ByVal description As String)
        m_id = id
        m_type = type
        m_date = [date]
        m_descr = description
    End Sub

    Public ReadOnly Property Id As Integer
        Get
            Return m_id
        End Get
    End Property

    Public ReadOnly Property Type As DblDedouChangeType
        Get
            Return m_type
        End Get
    End Property

    Public ReadOnly Property [Date] As Date
        Get
            Return m_date
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return m_descr
        End Get
    End Property
End Class
