Imports System.ComponentModel

''' <summary>
''' Base for long-running work. Derived classes supply Execute; the base raises the progress and
''' event notifications, and BeginExecute/EndExecute run Execute on a delegate thread.
''' </summary>
Public MustInherit Class TTask
  Implements IDisposable

  ' ----------------------------------------------------------------------------
  ' EVENTS -
  Public Event TaskEventOccurred(ByVal sender As Object, ByVal ta As TaskEventArgs)
  Public Event ProgressStepChanged(ByVal sender As Object, ByVal pa As ProgressEventArgs)
  Public Event ProgressItemChanged(ByVal sender As Object, ByVal pa As ProgressEventArgs)

  ''' <summary>
  ''' Created on the first BeginExecute and reused afterwards. EndExecute throws when BeginExecute
  ''' has never been called.
  ''' </summary>
  Private m_ExecDelegate As ExecuteTaskDelegate

  ' ----------------------------------------------------------------------------
  ' NAME: TTask.Execute
  ' DESC: Executes the task until completion or cancellation. This method
  '       is used by the framework and it must periodically check if the
  '       "Cancelled" property was set to true.
  '       This method must notify of the progression of the task using the 
  '       "ProgressStepChanged()" and "ProgressItemChanged()" events.
  '       This Execute() method is the only method in class TTask that
  '       can be run in a thread other than the UI thread. Any call to another
  '       TTask method must be dispatched to the UI thread before calling the
  '       target TTask method. Failure to do so will result in random crashes
  '       and deadlocks. Using VB's Invoke() method to dispatch calls involves
  '       using delegates and can be cumbersome and source of errors. 
  '       A much easier, cleaner and less error-prone way is to:
  '         - inherit the task from class TThreadedTask
  '         - call later "Mytask.BeginExecute().
  ' ----------------------------------------------------------------------------
  Public MustOverride Sub Execute()

  ' ----------------------------------------------------------------------------
  ' NAME: Dispose
  ' DESC: Cleans up the task.
  ' ----------------------------------------------------------------------------
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
  End Sub

  ''' <summary>
  ''' Derived classes release their resources in Dispose(True). SuppressFinalize skips finalization
  ''' for subclasses that add a finalizer.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

  ' ----------------------------------------------------------------------------
  ' NAME: TTask.ProgressStepChanged()
  ' DESC: Reports that the current task has entered a new step.
  ' ----------------------------------------------------------------------------
  Protected Overridable Overloads Sub OnProgressStepChanged(ByVal pa As ProgressEventArgs)
    ' Handlers run synchronously on the caller's thread. Under BeginExecute that is the worker
    ' thread, not the UI thread, so handlers touching controls must marshal themselves.
    RaiseEvent ProgressStepChanged(Me, pa)
  End Sub

  ' ----------------------------------------------------------------------------
  ' NAME: TTask.ProgressItemChanged()
  ' DESC: Reports that the current task has entered a new item.
  ' ----------------------------------------------------------------------------
  Protected Overridable Overloads Sub OnProgressItemChanged(ByVal pa As ProgressEventArgs)
    RaiseEvent ProgressItemChanged(Me, pa)
  End Sub

  ' ----------------------------------------------------------------------------
  ' NAME: TTask.TaskEventOccurred()
  ' DESC: Reports an event related to the task.
  ' ----------------------------------------------------------------------------
  Protected Overridable Overloads Sub OnTaskEventOccurred(ByVal ta As TaskEventArgs)
    RaiseEvent TaskEventOccurred(Me, ta)
  End Sub

  ' ----------------------------------------------------------------------------
  ' NAME: TTask.Cancelled
  ' DESC: Task can be cancelled. This is a request from the framework.
  ' NOTE: Execute() method of derived classes must periodically check this
  '       flag and exit when it is set.
  ' ----------------------------------------------------------------------------
  Protected m_Cancelled As Boolean
  ''' <summary>
  ''' Only a flag. Nothing in TTask stops Execute, so cancellation takes effect only where Execute
  ''' reads it.
  ''' </summary>
  Public Property Cancelled() As Boolean
    Get
      Return m_Cancelled
    End Get

    Set(ByVal Value As Boolean)
      m_Cancelled = Value
    End Set
  End Property

  ' ----------------------------------------------------------------------------
  ' NAME: TTask.BeginExecute()
  ' DESC: Starts the task execution in another thread.  When using this method
  '       the user can use the returned IAsyncResult by EndExecute() to get
  '       official notification of the end of execution with errors taken
  '       into account.
  ' ----------------------------------------------------------------------------
  Public Function BeginExecute(ByVal DelegateCallBack As AsyncCallback, _
                               ByVal DelegateAsyncState As Object) As IAsyncResult
    If m_ExecDelegate Is Nothing Then
      ' AddressOf binds to the overriding Execute of the derived class, since Execute is
      ' MustOverride.
      m_ExecDelegate = AddressOf Execute
    End If
    ' Delegate BeginInvoke queues Execute on a thread-pool thread, and the callback runs there
    ' when Execute returns. This pattern is supported on .NET Framework only.
    Return m_ExecDelegate.BeginInvoke(DelegateCallBack, DelegateAsyncState)
  End Function

  ' ----------------------------------------------------------------------------
  ' NAME: TTask.EndExecute()
  ' DESC: Returns the exception raised by the asynchronous execution, or
  '       Nothing if it completed without error.
  '       It raises an error if EndExecute is called without something
  '       to collect. Unlike the other environments, Microsoft has not yet
  '       figured out how to "launch a task and forget" from within the .NET
  '       framework. 
  ' ----------------------------------------------------------------------------
  Public Function EndExecute(ByVal ar As IAsyncResult) As Exception
    If (m_ExecDelegate Is Nothing OrElse ar Is Nothing) Then
      Throw New InvalidOperationException()
    End If
    Try
      ' EndInvoke blocks until Execute finishes and rethrows whatever it raised. Catching it here
      ' turns the exception into the return value, so callers test for Nothing instead of wrapping
      ' the call in Try.
      m_ExecDelegate.EndInvoke(ar)
      Return Nothing
    Catch ex As Exception
      Return ex
    End Try
  End Function

  ' ------------------------------
  ' Dispatch progress 
  ' ------------------------------
  Protected Overridable Overloads Sub NotifyProgressStepChange(ByVal stepText As String, ByVal maxItems As Integer)
    ' The maximum item count travels in ProgressEventArgs.Value. For item events, Value holds the
    ' item index instead.
    Me.OnProgressStepChanged(New ProgressEventArgs(stepText, maxItems))
  End Sub

  Protected Overridable Overloads Sub NotifyProgessItemChange(ByVal itemText As String, ByVal itemIndex As Integer)
    Me.OnProgressItemChanged(New ProgressEventArgs(itemText, itemIndex))
  End Sub

  ' ------------------------------
  ' Dispatch event 
  ' ------------------------------
  Protected Overridable Overloads Sub NotifyEvent(ByVal lvl As TraceLevel, ByVal text As String)
    Me.OnTaskEventOccurred(New TaskEventArgs(lvl, text))
  End Sub

  Protected Overridable Overloads Sub NotifyEvent(ByVal text As String)
    ' Goes through TaskEventArgs(String), so the level is TraceLevel.Info.
    Me.OnTaskEventOccurred(New TaskEventArgs(text))
  End Sub

  ' ------------------------------
  ' Dispatch exception 
  ' ------------------------------
  Protected Overridable Overloads Sub NotifyException(ByVal lvl As TraceLevel, ByVal text As String, ByVal ex As Exception)
    ' Uses the three-argument constructor, so the exception ends up in Value.
    Me.OnTaskEventOccurred(New TaskEventArgs(lvl, text, ex))
  End Sub

  Protected Overridable Overloads Sub NotifyException(ByVal text As String, ByVal ex As Exception)
    ' Defaults the level to TraceLevel.Error.
    Me.NotifyException(TraceLevel.Error, text, ex)
  End Sub

  ' ----------------------------------------------------------------------------
  ' CLASS: TaskEventArgs
  ' DESC: Describes a task event.
  ' ----------------------------------------------------------------------------
  Public Class TaskEventArgs : Inherits CancelEventArgs

    ''' <summary>
    ''' Stamped with local time when the args are built on the raising thread, not when a handler
    ''' sees them.
    ''' </summary>
    Public ReadOnly [Date] As DateTime    ' event date
    Public ReadOnly Level As TraceLevel ' event level
    Public ReadOnly Text As String        ' event text
    Public ReadOnly Value As Object       ' event value

    Private m_Cancel As Boolean           ' request the task to cancel

    Public Sub New(ByVal _lvl As TraceLevel, ByVal _text As String, ByVal _value As Object)
      MyBase.New()
      [Date] = DateTime.Now
      Level = _lvl
      Text = _text
      Value = _value
    End Sub

    ''' <summary>
    ''' Value stays Nothing with this overload.
    ''' </summary>
    Public Sub New(ByVal _lvl As TraceLevel, ByVal _text As String)
      MyBase.New()
      [Date] = DateTime.Now
      Level = _lvl
      Text = _text
    End Sub

    Public Sub New(ByVal _text As String)
      MyBase.New()
      [Date] = DateTime.Now
      Level = TraceLevel.Info
      Text = _text
    End Sub

    ''' <summary>
    ''' NotifyException does not use this overload; it passes an explicit level through the
    ''' three-argument constructor.
    ''' </summary>
    Public Sub New(ByVal _text As String, ByVal _ex As Exception)
      MyBase.New()
      [Date] = DateTime.Now
      Level = TraceLevel.Error
      Text = _text
      Value = _ex
    End Sub

  End Class

  ' ----------------------------------------------------------------------------
  ' CLASS: ProgressEventArgs
  ' DESC: Describes a new execution state.
  '       This class is used by the ProgressStepChanged() and 
  '       ProgressItemChanged() events
  ' ----------------------------------------------------------------------------
  Public Class ProgressEventArgs : Inherits CancelEventArgs

    ''' <summary>
    ''' The meaning of Value depends on the event: maximum count for step events, item index for
    ''' item events. It is 0 when the text-only constructor is used.
    ''' </summary>
    Public ReadOnly Text As String        ' current step/item description
    Public ReadOnly Value As Integer      ' progress value

    Public Sub New(ByVal _text As String, ByVal _value As Integer)
      MyBase.New()
      Text = _text
      Value = _value
    End Sub
    Public Sub New(ByVal _text As String)
      MyBase.New()
      Text = _text
    End Sub
    Public Sub New(ByVal _value As Integer)
      MyBase.New()
      Value = _value
    End Sub
  End Class

  ''' <summary>
  ''' Matches Execute's signature and is used only for BeginInvoke/EndInvoke.
  ''' </summary>
  Private Delegate Sub ExecuteTaskDelegate()

End Class
