Imports System.Threading
Imports Serilog

Namespace Actions
''' <summary>
''' The flags and stopwatches are only read and written under _Lock.
''' </summary>
Public Class RepeatableAction : Implements IDisposable
    Private _ThrottleMS As Integer
    Public ReadOnly Property ThrottleMS As Integer
        Get
            Return _ThrottleMS
        End Get
    End Property
    Private _CoalesceDelayedCallsUpToMS As Integer? = Nothing
    Public ReadOnly Property CoalesceDelayedCallsUpToMS As Integer?
        Get
            Return _CoalesceDelayedCallsUpToMS
        End Get
    End Property

    Private _AllowCallingFromSameThreadAsCaller As Boolean
    Public Property AllowCallingFromSameThreadAsCaller As Boolean
        Get
            Return _AllowCallingFromSameThreadAsCaller
        End Get
        Set(value As Boolean)
            _AllowCallingFromSameThreadAsCaller = value
        End Set
    End Property

    Private _NoMarshalToCallerThreadContext As Boolean
    Public Property NoMarshalToCallerThreadContext As Boolean
        Get
            Return _NoMarshalToCallerThreadContext
        End Get
        Set(value As Boolean)
            _NoMarshalToCallerThreadContext = value
        End Set
    End Property
    Private _Action As Action
    Private _AsyncAction As Func(Of Task)
    ''' <summary>
    ''' Shared by every wait and never replaced, so once Dispose cancels it no further run starts.
    ''' </summary>
    Private ReadOnly _CancellationSource As New CancellationTokenSource
    Public Event ExceptionOccurred As EventHandler(Of Exception)
    Private ReadOnly _Lock As New Object
    Private _LastCall As Stopwatch
    Private _FirstDelayedCall As Stopwatch
    Private _LastDelayedCall As Stopwatch
    Private _IsWaiting As Boolean
    Private _IsRunning As Boolean
    Private _IsQueued As Boolean


    Private Enum CallTypes
        Delayed
        Throttled
    End Enum

#Region " Constructors "
    Public Sub New(RepeatableAction As Action, Throttle As TimeSpan, Optional CoalesceDelayedCallsUpTo As TimeSpan? = Nothing)
        ' CInt rounds to whole milliseconds and throws OverflowException above Integer.MaxValue. A
        ' sub-millisecond value can round to 0 and is then rejected.
        Me.New(RepeatableAction, CInt(Throttle.TotalMilliseconds), If(CoalesceDelayedCallsUpTo Is Nothing, Nothing, New Integer?(CInt(CoalesceDelayedCallsUpTo.Value.TotalMilliseconds))))
    End Sub
    Public Sub New(RepeatableAction As Action, Optional ThrottleMS As Integer = 250, Optional CoalesceDelayedCallsUpToMS As Integer? = Nothing)
        If ThrottleMS < 1 Then Throw New ArgumentException("ThrottleMS must be greater than 0.", NameOf(ThrottleMS))

        If CoalesceDelayedCallsUpToMS IsNot Nothing Then
            If CoalesceDelayedCallsUpToMS < 1 Then Throw New ArgumentException("CoalesceDelayedCallsUpToMS must be greater than 0.", NameOf(CoalesceDelayedCallsUpToMS))
        End If

        If CoalesceDelayedCallsUpToMS IsNot Nothing Then
            ' Coalescing up to the throttle adds nothing, so it is turned off. The Nothing value
            ' makes the next comparison Nothing, which does not throw.
            If CoalesceDelayedCallsUpToMS = ThrottleMS Then CoalesceDelayedCallsUpToMS = Nothing
            If CoalesceDelayedCallsUpToMS < ThrottleMS Then Throw New ArgumentException("CoalesceDelayedCallsUpToMS must be greater than ThrottleMS.", NameOf(CoalesceDelayedCallsUpToMS))
        End If

        _ThrottleMS = ThrottleMS
        _CoalesceDelayedCallsUpToMS = CoalesceDelayedCallsUpToMS
        _Action = RepeatableAction
    End Sub
    Public Sub New(RepeatableAsyncAction As Func(Of Task), Throttle As TimeSpan, Optional CoalesceDelayedCallsUpTo As TimeSpan? = Nothing)
        Me.New(RepeatableAsyncAction, CInt(Throttle.TotalMilliseconds), If(CoalesceDelayedCallsUpTo Is Nothing, Nothing, New Integer?(CInt(CoalesceDelayedCallsUpTo.Value.TotalMilliseconds))))
    End Sub
    Public Sub New(RepeatableAsyncAction As Func(Of Task), Optional ThrottleMS As Integer = 250, Optional CoalesceDelayedCallsUpToMS As Integer? = Nothing)
        If ThrottleMS < 1 Then Throw New ArgumentException("ThrottleMS must be greater than 0.", NameOf(ThrottleMS))

        If CoalesceDelayedCallsUpToMS IsNot Nothing Then
            If CoalesceDelayedCallsUpToMS < 1 Then Throw New ArgumentException("CoalesceDelayedCallsUpToMS must be greater than 0.", NameOf(CoalesceDelayedCallsUpToMS))
        End If

        If CoalesceDelayedCallsUpToMS IsNot Nothing Then
            If CoalesceDelayedCallsUpToMS = ThrottleMS Then CoalesceDelayedCallsUpToMS = Nothing
            If CoalesceDelayedCallsUpToMS < ThrottleMS Then Throw New ArgumentException("CoalesceDelayedCallsUpToMS must be greater than ThrottleMS.", NameOf(CoalesceDelayedCallsUpToMS))
        End If

        _ThrottleMS = ThrottleMS
        _CoalesceDelayedCallsUpToMS = CoalesceDelayedCallsUpToMS
        _AsyncAction = RepeatableAsyncAction
    End Sub
#End Region ' Constructors

#Region " Trigger Action "
    Private Shared ReadOnly _Trace As ILogger = Serilog.Log.Logger.ForContext(Of RepeatableAction)()
    Public Sub CallThrottled()
        CallSoon(CallTypes.Throttled)
    End Sub
    Public Sub CallDelayed()
        CallSoon(CallTypes.Delayed)
    End Sub
    Private Sub CallSoon(CallType As CallTypes)
        'Determine if we can call the action immediately, or we need to wait.
        Dim DelayMS As Integer
        SyncLock _Lock
            ' If this is a delayed call then we need to add it to the delayed calls stopwatch track, otherwise if this has been called, or we are already doing some delayed calls are being done, then we should reset the delayed calls stopwatch track.
            If CallType = CallTypes.Delayed Then
                If _FirstDelayedCall Is Nothing Then
                    _FirstDelayedCall = Stopwatch.StartNew
                    _LastDelayedCall = _FirstDelayedCall
                Else
                    _LastDelayedCall = Stopwatch.StartNew
                End If
            Else
                ' A throttled request ends coalescing, so it is never held past the throttle.
                _FirstDelayedCall = Nothing
                _LastDelayedCall = Nothing
            End If

            ' If we are already running, then set IsQueued to true.
            If _IsRunning Then
                _IsQueued = True
                Exit Sub
            End If

            ' If we are already waiting, then do nothing, we will be called soon.
            If _IsWaiting Then Exit Sub

            'Determine wait time for next call.
            Dim ElapsedMS As Long = If(_LastCall?.ElapsedMilliseconds, If(CallType = CallTypes.Delayed, 0, Integer.MaxValue))
            If ElapsedMS >= ThrottleMS Then
                DelayMS = 0
            Else
                DelayMS = ThrottleMS - ElapsedMS
            End If

            'Set that we are waiting for a call to happen.
            _IsWaiting = True
        End SyncLock

        'Wait and call.  Calls CallSoon again if we are already running now from throuttled or delayed calls being called too soon and queuing them.
        Call CallWorkAsync(DelayMS, True)
    End Sub
    Private Async Function CallWorkAsync(DelayMS As Integer, OriginalContext As Boolean) As Task
        If DelayMS > 0 Then
            Try
                Await Task.Delay(DelayMS, _CancellationSource.Token).ConfigureAwait(Not NoMarshalToCallerThreadContext)
            Catch ex As TaskCanceledException
                ' A cancelled wait ends quietly and leaves _IsWaiting True, so later requests
                ' start nothing.
                Exit Function
            End Try
        Else
            If _CancellationSource.Token.IsCancellationRequested Then Exit Function

            'If told we do not allow recalling from the thread context that called us originally then we check first if we are on that context.  If we are, then we can simply create another thread and wait once, it must change threads by virtue of waiting once with that context.
            If OriginalContext AndAlso Not AllowCallingFromSameThreadAsCaller AndAlso (SynchronizationContext.Current Is Nothing OrElse Not NoMarshalToCallerThreadContext) Then
                Await Task.Yield ' let thread context change by waiting once
            ElseIf OriginalContext AndAlso Not AllowCallingFromSameThreadAsCaller Then
                Await Task.Delay(1, _CancellationSource.Token).ConfigureAwait(False) ' Can't rely on the caller context here, so call from far away using no capture.
            End If
        End If

        SyncLock _Lock
            ' Check the coalescing delay first, if we have at least one delayed call, and the feature is enabled.
            Dim CoalesceDelayMS As Long
            If CoalesceDelayedCallsUpToMS IsNot Nothing AndAlso _FirstDelayedCall IsNot Nothing AndAlso _LastDelayedCall IsNot Nothing Then

                ' Wait more time if we have not yet reached our coalesce delayed calls up to maximum delay time since the first call in our onslaught.
                CoalesceDelayMS = _FirstDelayedCall.ElapsedMilliseconds
                If CoalesceDelayMS < CoalesceDelayedCallsUpToMS Then
                    Dim RemainingCoalesceDelayMS As Long = CoalesceDelayedCallsUpToMS.Value - CoalesceDelayMS

                    ' Wait more time if the last time we called was LESS than the throttle, and the remaining coalesce delay time is more.
                    CoalesceDelayMS = _LastDelayedCall.ElapsedMilliseconds
                    If CoalesceDelayMS < ThrottleMS Then
                        Dim RemainingThrottleMS As Long = ThrottleMS - CoalesceDelayMS
                        ' The extra wait is capped by what is left of the coalescing limit.
                        ' Example: throttle 250, limit 1000, first delayed request 900 ms ago,
                        ' last 50 ms ago: the remaining throttle of 200 is cut to 100.
                        If RemainingThrottleMS > RemainingCoalesceDelayMS Then RemainingThrottleMS = RemainingCoalesceDelayMS
                        ' Both remainders are at least 1 here, so this always takes the Task.Delay
                        ' path and returns at its first await while the lock is held. _IsWaiting
                        ' stays True, so other requests only update the stopwatches.
                        CallWorkAsync(RemainingThrottleMS, False)
                        Exit Function
                    End If
                End If
            End If

            ' Reset the delayed call couters now that we are actually going to call.
            _FirstDelayedCall = Nothing
            _LastDelayedCall = Nothing
            _IsWaiting = False
            _IsRunning = True
        End SyncLock

        Try
            If _Action IsNot Nothing Then
                _Action.Invoke()
            ElseIf _AsyncAction IsNot Nothing Then
                Await _AsyncAction.Invoke().ConfigureAwait(Not NoMarshalToCallerThreadContext)
            End If
        Catch ex As Exception
            _Trace.Warning(ex, "Error running repeatable action.")
            RaiseEvent ExceptionOccurred(Me, ex)
        Finally
            Dim RunAgain As Boolean = False
            SyncLock _Lock
                _IsRunning = False
                ' This is measured from the end of the run, so the throttle spaces the end of one
                ' run from the start of the next.
                _LastCall = Stopwatch.StartNew
                ' Any number of requests during the run become one more run after a full
                ' ThrottleMS. _IsWaiting is set first so requests in between start nothing.
                If _IsQueued Then
                    _IsWaiting = True
                    _IsQueued = False
                    RunAgain = True
                End If
            End SyncLock
            If RunAgain Then CallWorkAsync(ThrottleMS, False)
        End Try
    End Function
#End Region ' Trigger Action

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only pending waits stop; a run already executing finishes.
        _CancellationSource.Cancel()
    End Sub

End Class
End Namespace
