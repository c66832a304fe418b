' Wraps a failure raised while running a database command in an exception whose message gives the
' command type and text. The original exception is kept as the inner exception. The constructor is
' private, so callers go through the shared ThrowException.
Imports trig
Imports trig.sql
Imports trig.trig_lib

Namespace Global.trig
Public Class TDbCommandException
    Inherits Exception

    ' -----------------------------------------------------------------------
    ' -- Error handling
    ' -----------------------------------------------------------------------

    Private m_CmdType As CommandType
    Private m_CmdText As String

    ''' <summary>
    ''' Never returns normally; it always throws. The message starts with a fixed header line. With
    ''' a command it adds the type and the command text, with each line tab-prefixed by
    ''' TString.PrefixLines; without one it adds the text undefined command.
    ''' </summary>
    Friend Shared Sub ThrowException(ByVal cmd As IDbCommand, ByVal ex As Exception)
        Dim msg As String = "Data command exception" & ControlChars.CrLf & vbTab
        If cmd Is Nothing Then
            msg += "undefined command"
        Else
            msg += "Type = " & cmd.CommandType.ToString()
            msg += ControlChars.CrLf & TString.PrefixLines(cmd.CommandText, vbTab)
        End If
        Throw New TDbCommandException(cmd, msg, ex)
    End Sub

    Private Sub New(ByVal cmd As IDbCommand, ByVal msg As String, ByVal ex As Exception)
        MyBase.new(msg, ex)
        If cmd Is Nothing Then
            Me.m_CmdType = CommandType.Text
            Me.m_CmdText = "undefined"
        Else
            Me.m_CmdType = cmd.CommandType
            Me.m_CmdText = cmd.CommandText
        End If
    End Sub

End Class
End Namespace
