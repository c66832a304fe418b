''' <summary>
''' DblWorker is the base for jobs run on a BackgroundWorker through DblWorkerHelper, which passes
''' itself to Execute. The helper sends progress through ReportProgress as DblWorkerEventArgs and
''' raises it again as DblNotifierAvancement on the ProgressChanged side; -1 marks an absent current
''' or maximum value. Cancel succeeds only when the worker supports cancellation and the
''' BackgroundWorker is busy; it then calls CancelAsync and sets Cancelled. When a worker changes
''' its support flag, the helper vetoes the change while a cancellation is pending. Both paths lock
''' on the worker, so a switch and a Cancel call cannot interleave.
''' </summary>
Public MustInherit Class DblWorker
    Public Event SupportsCancellationChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    Private m_supportsCancel As Boolean = False
    Public MustOverride Sub Execute(ByVal wh As DblWorkerHelper)
    Public Sub New(ByVal supportsCancel As Boolean)
        m_supportsCancel = supportsCancel
    End Sub
    Public Sub New()

    End Sub

    Public ReadOnly Property SupportsCancellation() As Boolean
        Get
            Return m_supportsCancel
        End Get
    End Property
    Protected Function SetSupportsCancel(ByVal c As Boolean) As Boolean
        'à implementer par le dérivé si nécessaire
        If c = m_supportsCancel Then Return True
        Dim e As New System.ComponentModel.CancelEventArgs
        OnSupportsCancellationChanged(e)
        If Not e.Cancel Then
            m_supportsCancel = c
            Return True
        Else
            Return False
        End If
    End Function

    Protected Overridable Sub OnSupportsCancellationChanged(ByVal e As System.ComponentModel.CancelEventArgs)
        RaiseEvent SupportsCancellationChanged(Me, e)
    End Sub
End Class
Public Class DblWorkerEventArgs
    Inherits EventArgs
    Public ReadOnly Message As String
    Public ReadOnly CurrentValue As Integer
    Public ReadOnly MaxValue As Integer
    Public ReadOnly UserData As Object

    Public Sub New(ByVal message As String, _
                ByVal currentValue As Integer, ByVal maxValue As Integer, ByVal userData As Object)
        Me.Message = message
        Me.CurrentValue = currentValue
        Me.MaxValue = maxValue
        Me.UserData = userData
    End Sub
    Public Sub New(ByVal message As String, ByVal currentValue As Integer, ByVal maxValue As Integer)
        Me.New(message, currentValue, maxValue, Nothing)
    End Sub
    Public Sub New(ByVal message As String, ByVal currentValue As Integer)
        Me.New(message, currentValue, -1, Nothing)
    End Sub
    Public Sub New(ByVal message As String)
        Me.New(message, -1, -1, Nothing)
    End Sub
End Class
Public Class DblWorkerHelper
    Public Event DblNotifierAvancement(ByVal sender As Object, ByVal e As DblWorkerEventArgs)

    Private WithEvents m_worker As DblWorker
    Private WithEvents m_bgw As System.ComponentModel.BackgroundWorker
    Private m_cancelled As Boolean

    Public Sub New(ByVal wrk As DblWorker, ByVal bgw As System.ComponentModel.BackgroundWorker)
        m_worker = wrk
        m_bgw = bgw
    End Sub

    Public ReadOnly Property Worker() As DblWorker
        Get
            Return m_worker
        End Get
    End Property

    'only for the worker
    Public ReadOnly Property CancellationPending() As Boolean
        Get
            Return m_bgw.CancellationPending
        End Get
    End Property
    Public ReadOnly Property Cancelled() As Boolean
        Get
            Return m_cancelled
        End Get
    End Property


    Public Sub NotifierAvancement(ByVal e As DblWorkerEventArgs)
        m_bgw.ReportProgress(0, e)
    End Sub
    Public Sub NotifierAvancement(ByVal message As String, ByVal currentValue As Integer, ByVal maxValue As Integer)
        NotifierAvancement(New DblWorkerEventArgs(message, currentValue, maxValue))
    End Sub
    Public Sub NotifierAvancement(ByVal message As String, ByVal currentValue As Integer)
        NotifierAvancement(New DblWorkerEventArgs(message, currentValue))
    End Sub
    Public Sub NotifierAvancement(ByVal message As String)
        NotifierAvancement(New DblWorkerEventArgs(message))
    End Sub
    Protected Overridable Sub OnDblNotifierAvancement(ByVal e As DblWorkerEventArgs)
        RaiseEvent DblNotifierAvancement(Me, e)
    End Sub
    Private Sub m_bgw_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles m_bgw.ProgressChanged
        OnDblNotifierAvancement(DirectCast(e.UserState, DblWorkerEventArgs))
    End Sub

    Private Sub m_worker_SupportsCancellationChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles m_worker.SupportsCancellationChanged
        'arret propre du worker
        SyncLock m_worker
            e.Cancel = m_bgw.CancellationPending()
        End SyncLock
    End Sub

    Public Function Cancel() As Boolean
        SyncLock m_worker
            If Not m_worker.SupportsCancellation Then Return False
            If Not m_bgw.IsBusy Then Return False
            m_bgw.CancelAsync()
            m_cancelled = True
            Return True
        End SyncLock
    End Function
End Class
