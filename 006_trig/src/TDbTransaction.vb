''' <summary>
''' The transaction a TDbConnection currently owns. Commands created through it, or through the
''' connection while it is current, are enlisted in it; Commit and Rollback end it for the
''' connection as CommitCurrentTransaction and RollbackCurrentTransaction do.
''' </summary>
Public Class TDbTransaction

    Private ReadOnly m_Cn As TDbConnection
    Private ReadOnly m_Tx As DbTransaction

    Friend Sub New(ByVal cn As TDbConnection, ByVal tx As DbTransaction)
        m_Cn = cn
        m_Tx = tx
    End Sub

    Public ReadOnly Property Transaction() As DbTransaction
        Get
            Return m_Tx
        End Get
    End Property

    Public Function CreateCommand(ByVal text As String, ByVal type As CommandType) As TDbCommand
        Return m_Cn.CreateCommand(text, type)
    End Function

    Public Function ExecuteNonQuery(ByVal sql As String) As Integer
        Return m_Cn.ExecuteNonQuery(sql)
    End Function

    Public Function ExecuteUpdateCommand(ByVal c As SqlUpdateCommand) As Integer
        Return m_Cn.ExecuteUpdateCommand(c)
    End Function

    Public Sub Commit()
        If m_Cn.CurrentTransaction Is Me Then
            m_Cn.CommitCurrentTransaction()
        Else
            m_Tx.Commit()
        End If
    End Sub

    Public Sub Rollback()
        If m_Cn.CurrentTransaction Is Me Then
            m_Cn.RollbackCurrentTransaction()
        Else
            m_Tx.Rollback()
        End If
    End Sub

End Class
