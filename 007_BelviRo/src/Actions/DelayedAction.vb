Option Explicit On
Option Infer Off
Option Strict On

Imports BelviRo.ThreadPool

Namespace Actions

''' <summary>
''' A DelayedAction waits a specified time and can perform an action that does not need to happen immediately, such as
''' saving a Settings class or disk file after a period of rapid change.
''' <para>Saving infrequently can reduce the amount of disk and network I/O, especially to writable DVDs.</para>
''' <para>In addition, the program will be more responsive, since it will not be waiting on I/O very often.</para>
''' </summary>
Public Class DelayedAction
  Implements IDisposable

  ' The Within property contents
  Private WithinValue As TimeSpan
  Public ReadOnly Property Within As TimeSpan
    Get
      Return WithinValue
    End Get
  End Property

  ' The MaximumDelay property contents
  Private MaximumDelayValue As TimeSpan?
  Public ReadOnly Property MaximumDelay As TimeSpan?
    Get
      Return MaximumDelayValue
    End Get
  End Property

  ' Class Statistics
  Public Shared ReadOnly Property StatisticsSummary As StatisticsSummaryInfo
    Get
      SyncLock StatisticsLock
        ' The copy is taken under the lock so the caller gets consistent counts that later changes
        ' do not affect.
        Dim Result As StatisticsSummaryInfo = StatisticsSummaryValue.CloneMe
        Result.SharedPoolStatistics = Threads.CurrentPoolStatistics
        Return Result
      End SyncLock
    End Get
  End Property
  Public Class StatisticsSummaryInfo
    Public WaitingCount As Integer ' Currently waiting for an Action
    Public RunningCount As Integer ' Currently running the Action
    Public QueuedCount As Integer ' Currently queued waiting for a pool thread to run it on
    Public SharedPoolStatistics As PoolStatistics
    Friend Function CloneMe() As StatisticsSummaryInfo
      Return DirectCast(MemberwiseClone(), StatisticsSummaryInfo)
    End Function
  End Class
  Private Shared StatisticsSummaryValue As New StatisticsSummaryInfo()
  Private Shared ReadOnly StatisticsLock As New Object
  ''' <summary>
  ''' One pool is shared by every DelayedAction, so its statistics cover all instances.
  ''' </summary>
  Private Shared ReadOnly Threads As New ThreadPool(100, 1000, Nothing, Threading.ThreadPriority.Normal)

  ''' <summary>
  ''' Constructor
  ''' </summary>
  ''' <param name="WithinMS">The delay in milliseconds</param>
  ''' <param name="MaximumDelayMS">The maximum number of milliseconds after the first CallSoon before it will activate anyway</param>
  Public Sub New(Optional WithinMS As Integer = 250, Optional MaximumDelayMS As Integer? = 1000)

    ' Validate MaximumDelay
    If WithinMS > MaximumDelayMS Then MaximumDelayMS = WithinMS

    ' Set the properties
    WithinValue = TimeSpan.FromMilliseconds(WithinMS)
    ' With no maximum, steady calls can postpone the action indefinitely.
    If MaximumDelayMS.HasValue Then MaximumDelayValue = TimeSpan.FromMilliseconds(MaximumDelayMS.Value)

    ' Register for Disposal
    Disposables.Register(Me)
  End Sub

  ' These are used to queue up background work
  Private ReadOnly Lock As New Object
  Private ReadOnly CancelLock As New Object
  Private ReadOnly Wait As New Threading.EventWaitHandle(False, Threading.EventResetMode.AutoReset)
  Private IsWaiting As Boolean
  Private StartedWaiting As Stopwatch
  Private IsRunning As Boolean
  Private ContinueWaitingAfterRun As Boolean
  Private WaitingAfterRun As Boolean

  ''' <summary>
  ''' Cancel all pending actions (but wait for a running action to finish) - use this ONLY if you are canceling all pending actions
  ''' </summary>
  Public Sub CancelAll()
    ' CancelWait is AutoReset and releases one waiter per Set, so concurrent CancelAll calls are
    ' serialized here.
    SyncLock CancelLock
      Dim WaitForCancel As Boolean = False
      SyncLock Lock
        If IsWaiting OrElse IsRunning Then
          ' Exit early and cause the scheduled work not to do anything
          IsCanceled = True
          ' This wakes the worker so it sees IsCanceled on its next pass instead of after the full
          ' delay.
          Wait.Set()
          ' A worker that is only waiting exits by itself, so the caller blocks only for a running
          ' action.
          If IsRunning Then
            WaitForCancel = True
          End If
        End If
      End SyncLock
      If WaitForCancel Then
        ' The wait is bounded, so CancelAll can return while the action is still running.
        CancelWait.WaitOne(TimeSpan.FromMinutes(1.0))
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' Call an action repeatedly, and soon, but within limits.
  ''' <para>Important: only a weak reference is kept to TheAction, so the caller must keep its own reference to it.</para>
  ''' <para>If the action has been garbage-collected by the time it is due, nothing is run.</para>
  ''' </summary>
  ''' <param name="TheAction">The action to do - it is held by a weak reference.</param>
  Public Sub CallSoonWeak(TheAction As Action)
    CallSoon(TheAction, True)
  End Sub

  Public Sub CallSoon(TheAction As Action)
    CallSoon(TheAction, False)
  End Sub

  Private Sub CallSoon(TheAction As Action, WeakReference As Boolean)
    SyncLock Lock
      ' Calls after disposal are silently ignored.
      If disposedValue Then Return
      ' At most one worker exists per instance. Later calls only extend the wait, and the action
      ' passed by the call that started the wait is the one that runs.
      If IsWaiting OrElse IsRunning Then
        ' Signal the worker thread to loop some more
        Wait.Set()
        ' Nobody reads Wait while the action runs, so the follow-up is scheduled after the run
        ' instead.
        If IsRunning Then
          ' Also, schedule another callback as soon as the IsRunning finishes
          ContinueWaitingAfterRun = True
          Return
        End If
      Else
        ' Update the statistics that we have a new action waiting
        SyncLock StatisticsLock
          StatisticsSummaryValue.QueuedCount += 1
        End SyncLock
        ' Tell the background thread to wait up to a while before running the action
        IsWaiting = True
        If MaximumDelay.HasValue Then
          StartedWaiting = Stopwatch.StartNew
        End If
        If WeakReference Then
          Dim WeakAction As New WeakReference(TheAction)
          WeakAction.Target = TheAction
          ' This clears any signal left from an earlier cycle so that the first wait is not ended
          ' by it.
          Wait.Reset()
          Threads.Run(AddressOf CallSoonWork, WeakAction, Nothing)
        Else
          Wait.Reset()
          Threads.Run(AddressOf CallSoonWork, TheAction, Nothing)
        End If

      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' This is the worker thread logic for CallSoon and any continuation CallSoonWork logic.
  ''' </summary>
  ''' <param name="ActionOrWeakReference">The action to run (as a WeakReference or Action object</param>
  Private Sub CallSoonWork(ActionOrWeakReference As Object)
    ' Get the parameters
    Dim WeakAction As WeakReference = TryCast(ActionOrWeakReference, WeakReference)
    Dim TheAction As Action = TryCast(ActionOrWeakReference, Action)

    ' Update the statistics to indicate that the work is no longer in the queue
    SyncLock StatisticsLock
      StatisticsSummaryValue.QueuedCount -= 1
      StatisticsSummaryValue.WaitingCount += 1
    End SyncLock

    ' Loop within this thread until such time as the action should be processed
    Dim ThisDelay As TimeSpan
    Dim ReachedMaximum As Boolean
    ' Each signal from CallSoon makes WaitOne return True and restarts the full Within wait, so
    ' the action runs only after a quiet gap or when the maximum is reached. Example: Within 250
    ' ms, maximum 1000 ms, calls every 100 ms: at 900 ms elapsed the wait shrinks to 100 ms, and
    ' at 1000 ms it runs.
    Do

      ' Find the next time we should wake up
      ThisDelay = Within
      ReachedMaximum = False
      If MaximumDelay.HasValue Then
        Dim ElapsedSinceStart As TimeSpan = StartedWaiting.Elapsed
        Dim RemainingUntilMaximum As TimeSpan = MaximumDelay.Value - ElapsedSinceStart
        ' This clamp is needed because WaitOne throws on a negative TimeSpan other than -1 ms, and
        ' -1 ms would wait forever.
        If RemainingUntilMaximum < TimeSpan.Zero Then RemainingUntilMaximum = TimeSpan.Zero
        If ThisDelay > RemainingUntilMaximum Then
          ThisDelay = RemainingUntilMaximum
          If ThisDelay = TimeSpan.Zero Then ReachedMaximum = True
        End If
      End If

      SyncLock Lock
        WaitingAfterRun = False
        ' Cancellation is checked before every wait, including a worker that was queued but had
        ' not yet started.
        If StopIfCanceled() Then Return
      End SyncLock

      ' Wait a while, and/or for the Wait event to be signaled
    Loop While Not ReachedMaximum AndAlso Wait.WaitOne(ThisDelay)

    ' Statistics - it is about to run
    SyncLock Lock
      If StopIfCanceled() Then Return
      ' From here on, CallSoon requests a continuation instead of signaling Wait.
      IsRunning = True
      IsWaiting = False
      StartedWaiting = Nothing
      SyncLock StatisticsLock
        StatisticsSummaryValue.WaitingCount -= 1
        StatisticsSummaryValue.RunningCount += 1
      End SyncLock
    End SyncLock

    ' Do the work (don't block the lock)
    Try
      If WeakAction IsNot Nothing Then
        ' Target is Nothing once the action has been collected. Nothing then runs, but the state
        ' still cycles normally.
        Dim ActualAction As Action = DirectCast(WeakAction.Target, Action)
        If ActualAction IsNot Nothing Then
          ActualAction.Invoke()
        End If
      ElseIf TheAction IsNot Nothing Then
        TheAction.Invoke
      End If
    Catch ' Reset the state, then pass the error on
      ' Clearing IsRunning lets a later CallSoon start a new worker even though the action threw.
      SyncLock Lock
        IsRunning = False
        SyncLock StatisticsLock
          StatisticsSummaryValue.RunningCount -= 1
        End SyncLock
        If IsCanceled Then
          IsCanceled = False
          CancelWait.Set()
        End If
      End SyncLock
      Throw
    End Try

    ' Statistics - it has run
    SyncLock Lock
      IsRunning = False
      If Not ContinueWaitingAfterRun OrElse IsCanceled Then
        SyncLock StatisticsLock
          StatisticsSummaryValue.RunningCount -= 1
        End SyncLock
        ' This releases the CancelAll caller blocked on CancelWait.
        If IsCanceled Then
          IsCanceled = False
          CancelWait.Set()
          Return
        End If
      Else
        ' Continue waiting after run (goes back to queued state)
        SyncLock StatisticsLock
          StatisticsSummaryValue.QueuedCount += 1
          StatisticsSummaryValue.RunningCount -= 1
        End SyncLock

        ' The continuation restarts the maximum-delay clock from the end of the run. IsWaiting is
        ' set again so that calls before the worker starts only signal it.
        IsWaiting = True
        ContinueWaitingAfterRun = False
        WaitingAfterRun = True
        StartedWaiting = Stopwatch.StartNew
        Wait.Reset()
        If WeakAction IsNot Nothing Then
          Threads.Run(AddressOf CallSoonWork, WeakAction, Nothing)
        Else
          Threads.Run(AddressOf CallSoonWork, TheAction, Nothing)
        End If
      End If
    End SyncLock

  End Sub

  Private ReadOnly CancelWait As New Threading.EventWaitHandle(False, Threading.EventResetMode.AutoReset)
  Private IsCanceled As Boolean

  ''' <summary>
  ''' Called under Lock before the action runs: a canceled worker stops waiting and gets True.
  ''' </summary>
  Private Function StopIfCanceled() As Boolean
    If Not IsCanceled Then Return False
    IsCanceled = False
    IsWaiting = False
    StartedWaiting = Nothing
    SyncLock StatisticsLock
      StatisticsSummaryValue.WaitingCount -= 1
    End SyncLock
    Return True
  End Function

#Region "Dispose"

  Private disposedValue As Boolean

  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not disposedValue Then
      SyncLock Lock
        ' The flag is set under Lock, so a concurrent CallSoon either schedules before it is set
        ' or returns without scheduling.
        disposedValue = True
      End SyncLock
      ' CancelAll may block for up to a minute for a running action.
      If disposing Then
        ' If this is disposing, cancel any running waits
        CancelAll()
      End If
    End If
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(disposing:=True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region

End Class

End Namespace
