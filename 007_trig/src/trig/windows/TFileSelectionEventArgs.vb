' Event data that carries a chosen file path and a flag telling whether it came from a
' file-selection dialog. Because it inherits CancelEventArgs, a handler can set Cancel to reject
' the selection.
Imports System.ComponentModel

Namespace trig.windows
Public Class TFileSelectionEventArgs
    Inherits CancelEventArgs

    Public Sub New(ByVal file As String, ByVal fseldlg As Boolean)
        MyBase.New()
        m_file = file
        m_fileSelectionDialog = fseldlg
    End Sub

#Region "Proprietes"

    Private m_file As String

    Public ReadOnly Property File() As String
        Get
            Return m_file
        End Get
    End Property

    Private m_fileSelectionDialog As Boolean

    Public ReadOnly Property FileSelectionDialog() As Boolean
        Get
            Return m_fileSelectionDialog
        End Get
    End Property

#End Region

End Class
End Namespace
