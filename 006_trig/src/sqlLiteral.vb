''' <summary>
''' Wraps raw SQL text that SqlFormatter emits verbatim instead of quoting, with an optional
''' TypeCode tag that defaults to Empty; GETDATE and SYSDATE are shared ready-made current-time
''' literals.
''' </summary>
Public Class SqlLiteral
    Public Shared ReadOnly GETDATE As New SqlLiteral("GETDATE()")
    Public Shared ReadOnly SYSDATE As New SqlLiteral("SYSDATE")

    Private m_l As String
    Private m_type As TypeCode

    Public Sub New(ByVal l As String, ByVal type As TypeCode)
        m_l = l
        m_type = type
    End Sub

    Public Sub New(ByVal l As String)
        Me.New(l, TypeCode.Empty)
    End Sub


    ReadOnly Property Type() As TypeCode
        Get
            Return m_type
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return m_l
    End Function
End Class 'SqlLiteral
