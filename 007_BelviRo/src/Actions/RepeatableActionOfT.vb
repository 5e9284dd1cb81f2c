Imports System.Diagnostics
Imports System.Threading

Namespace Actions
''' <summary>
''' An action that can be repeated.
''' </summary>
''' <typeparam name="T">The type of parameter to be passed to the repeatable action.</typeparam>
''' <remarks>
''' This class is useful for creating actions that are repeated throttled or delayed. Throttled repeated calls will
''' result of execution as soon as possible but no more than one time per specified period of time. Delayed repeated
''' calls will result in the repeated action being called only once after a delay. Methods can be delayed up to another
''' shorter amount of time so that many changes are coalesced into a single call.
''' </remarks>
Public Class RepeatableAction(Of T)
	Implements IDisposable

	Private Shared ReadOnly _Trace As Serilog.ILogger = Serilog.Log.Logger.ForContext(Of RepeatableAction(Of T))()

	''' <summary>
	''' The minimum amount of time between calls to the repeatable action.
	''' </summary>
	Public ReadOnly Property ThrottleMS As Integer
	''' <summary>
	''' The jitter delay before calling the repeatable action within which other calls can be "deduped".
	''' </summary>
	Public ReadOnly Property CoalesceDelayedCallsUpToMS As Integer? = Nothing
	Public Property AllowCallingFromSameThreadAsCaller As Boolean
	Public Property NoMarshalToCallerThreadContext As Boolean
	''' <summary>
	''' When <c>True</c>, the repeatable action will coalesce parameters, effectively eliminating duplicate calls.
	''' <c>False</c> will result in a repeatable action being called with each individual parameter, regardless of
	''' whether they are the same or not.
	''' </summary>
	Public Property CoalesceParameters As Boolean = True

	Private _Action As Action(Of T)
	Private _AsyncAction As Func(Of T, Tasks.Task)
	Private _CancellationSource As New CancellationTokenSource()
	Public Event ExceptionOccurred As EventHandler(Of Exception)
	''' <summary>
	''' Guards the queue, the stopwatches and the three state flags.
	''' </summary>
	Private _Lock As New Object
	Private _LastCall As Stopwatch
	Private _FirstDelayedCall As Stopwatch
	Private _LastDelayedCall As Stopwatch
	Private _IsWaiting As Boolean
	Private _IsRunning As Boolean
	Private _IsQueued As Boolean
	Private _Parameters As New Queue(Of T)

	''' <summary>
	''' Creates a new <see cref="RepeatableAction"/> with the given action and throttle.
	''' </summary>
	''' <param name="RepeatableAction">The action for execution.</param>
	''' <param name="Throttle">The minimum amount of time between calls to the repeatable action.</param>
	''' <param name="CoalesceDelayedCallsUpTo">The jitter delay before calling the repeatable action within which other calls can be "deduped".</param>
	Public Sub New(RepeatableAction As Action(Of T), Throttle As TimeSpan, Optional CoalesceDelayedCallsUpTo As TimeSpan? = Nothing)
		' Nothing becomes 0, which turns coalescing off. CInt throws when the span exceeds the
		' Integer range of milliseconds.
		Me.New(RepeatableAction, CInt(Throttle.TotalMilliseconds), If(CoalesceDelayedCallsUpTo Is Nothing, 0, CInt(CoalesceDelayedCallsUpTo.Value.TotalMilliseconds)))
	End Sub

	''' <summary>
	''' Creates a new <see cref="RepeatableAction"/> with the given action and throttle.
	''' </summary>
	''' <param name="RepeatableAction">The action for execution.</param>
	''' <param name="ThrottleMS">The minimum amount of time between calls to the repeatable action.</param>
	''' <param name="CoalesceDelayedCallsUpToMS">The jitter delay before calling the repeatable action within which other calls can be "deduped".</param>
	Public Sub New(RepeatableAction As Action(Of T), Optional ThrottleMS As Integer = 250, Optional CoalesceDelayedCallsUpToMS As Integer? = Nothing)
		Me.ThrottleMS = ThrottleMS
		Me.CoalesceDelayedCallsUpToMS = CoalesceDelayedCallsUpToMS
		Me._Action = RepeatableAction
	End Sub

	''' <summary>
	''' Creates a new <see cref="RepeatableAction"/> with the given action and throttle.
	''' </summary>
	''' <param name="RepeatableAsyncAction">The async action for execution.</param>
	''' <param name="Throttle">The minimum amount of time between calls to the repeatable action.</param>
	''' <param name="CoalesceDelayedCallsUpTo">The jitter delay before calling the repeatable action within which other calls can be "deduped".</param>
	Public Sub New(RepeatableAsyncAction As Func(Of T, Tasks.Task), Throttle As TimeSpan, Optional CoalesceDelayedCallsUpTo As TimeSpan? = Nothing)
		Me.New(RepeatableAsyncAction, CInt(Throttle.TotalMilliseconds), If(CoalesceDelayedCallsUpTo Is Nothing, 0, CInt(CoalesceDelayedCallsUpTo.Value.TotalMilliseconds)))
	End Sub

	''' <summary>
	''' Creates a new <see cref="RepeatableAction"/> with the given action and throttle.
	''' </summary>
	''' <param name="RepeatableAsyncAction">The async action for execution.</param>
	''' <param name="ThrottleMS">The minimum amount of time between calls to the repeatable action.</param>
	''' <param name="CoalesceDelayedCallsUpToMS">The jitter delay before calling the repeatable action within which other calls can be "deduped".</param>
	Public Sub New(RepeatableAsyncAction As Func(Of T, Tasks.Task), Optional ThrottleMS As Integer = 250, Optional CoalesceDelayedCallsUpToMS As Integer? = Nothing)
		Me.ThrottleMS = ThrottleMS
		Me.CoalesceDelayedCallsUpToMS = CoalesceDelayedCallsUpToMS
		Me._AsyncAction = RepeatableAsyncAction
	End Sub

	''' <summary>
	''' Queues a call to the repeatable action with the given parameters, ensuring at least a specified amount of
	''' throttle between each call.
	''' </summary>
	''' <param name="Parameter">The parameter value to be passed to the repeatable action.</param>
	Public Sub CallThrottled(Parameter As T)
		CallSoon(CallTypes.Throttled, Parameter)
	End Sub

	''' <summary>
	''' Queues a call to the repeatable action with the given parameters, ensuring the call is delayed at least a
	''' specified amount of time then coalescing calls in that period into one single call.
	''' </summary>
	''' <param name="Parameter">The parameter value to be passed to the repeatable action.</param>
	Public Sub CallDelayed(Parameter As T)
		CallSoon(CallTypes.Delayed, Parameter)
	End Sub

	''' <summary>
	''' Queues a call to the repeatable action.
	''' </summary>
	''' <param name="CallType">The call type, delayed or throttled.</param>
	''' <param name="Parameter">The parameter to be used for the next scheduled run.</param>
	Private Sub CallSoon(CallType As CallTypes, Parameter As T)
		Dim DelayMS As Integer
		SyncLock _Lock
			_Parameters.Enqueue(Parameter)
			If CallType = CallTypes.Delayed Then
				If _FirstDelayedCall Is Nothing Then
					_FirstDelayedCall = Stopwatch.StartNew
					_LastDelayedCall = _FirstDelayedCall
				Else
					_LastDelayedCall = Stopwatch.StartNew
				End If
			Else
				' A throttled call ends delayed coalescing, so the pending run is no longer pushed
				' back.
				_FirstDelayedCall = Nothing
				_LastDelayedCall = Nothing
			End If
			' A call made during a run is picked up by the rerun in the Finally block. A call made
			' during a wait is picked up by the pending run.
			If _IsRunning Then
				_IsQueued = True
				Exit Sub
			End If
			If _IsWaiting Then Exit Sub

			' With no previous run, a delayed call waits the full ThrottleMS and a throttled call
			' runs at once. For example, with ThrottleMS 250 and the last run ending 100 ms ago,
			' the wait is 150 ms.
			Dim ElapsedSinceLastRunMS = If(_LastCall?.ElapsedMilliseconds, If(CallType = CallTypes.Delayed, 0, Integer.MaxValue))
			If ElapsedSinceLastRunMS >= ThrottleMS Then
				DelayMS = 0
			Else
				DelayMS = CInt(ThrottleMS - ElapsedSinceLastRunMS)
			End If
			' Set before the lock is released so that a concurrent caller cannot start a second
			' run.
			_IsWaiting = True
		End SyncLock

		' Not awaited. Cancellation during the delay ends the call quietly, and action errors are
		' reported through ExceptionOccurred.
		CallWorkAsync(DelayMS, OriginalContext:=True)
	End Sub

	Private Async Function CallWorkAsync(DelayMS As Integer, OriginalContext As Boolean) As Task
		If DelayMS > 0 Then
			Try
				Await Tasks.Task.Delay(DelayMS, _CancellationSource.Token).ConfigureAwait(Not NoMarshalToCallerThreadContext)
			Catch ex As TaskCanceledException
				Exit Function
			End Try
		Else
			If _CancellationSource.Token.IsCancellationRequested Then Exit Function
			' With a SynchronizationContext and NoMarshalToCallerThreadContext set, Yield would
			' post back to that context. Delay with ConfigureAwait(False) moves the work off it
			' instead.
			If OriginalContext AndAlso Not AllowCallingFromSameThreadAsCaller Then
				' Always marshal the first call to the continuation on the current thread.
				' This ensures that _all_ calls happen on another thread from the caller.
				If SynchronizationContext.Current Is Nothing OrElse Not NoMarshalToCallerThreadContext Then
					Await Tasks.Task.Yield
				Else
					Await Tasks.Task.Delay(1, _CancellationSource.Token).ConfigureAwait(False)
				End If
			End If
		End If

		Dim Params As Queue(Of T)
		SyncLock _Lock
			' A delayed run keeps being pushed back while delayed calls keep arriving. The new
			' wait is the smaller of two values: what is left of ThrottleMS since the newest call,
			' and what is left of the coalesce window since the first call. For example, with a
			' window of 1000, ThrottleMS 250, first call 300 ms ago and last call 50 ms ago, the
			' wait is min(200, 700) = 200. A window of 0 never reschedules.
			If CoalesceDelayedCallsUpToMS IsNot Nothing AndAlso _FirstDelayedCall IsNot Nothing AndAlso _LastDelayedCall IsNot Nothing Then
				Dim FirstDelayed = _FirstDelayedCall.ElapsedMilliseconds
				If FirstDelayed < CType(CoalesceDelayedCallsUpToMS, Integer) Then
					Dim FirstDelayedCoalesced = CInt(CType(CoalesceDelayedCallsUpToMS, Integer) - FirstDelayed)
					Dim LastDelayed = _LastDelayedCall.ElapsedMilliseconds
					If LastDelayed < ThrottleMS Then
						Dim CallDelay = CInt(ThrottleMS - LastDelayed)
						If CallDelay > FirstDelayedCoalesced Then CallDelay = FirstDelayedCoalesced
						' The delay here is always above zero, so this returns at its first await.
						' _IsWaiting stays True, so new calls only enqueue.
						CallWorkAsync(CallDelay, OriginalContext:=False)
						Return
					End If
				End If
			End If
			_FirstDelayedCall = Nothing
			_LastDelayedCall = Nothing
			_IsWaiting = False
			_IsRunning = True

			' Each parameter is compared only with the one just before it, whether that one was
			' kept or dropped. The first parameter is always kept, and so is any parameter that is
			' not IEquivalentParameter. For example, A, A', B gives A, B.
			If CoalesceParameters Then
				Params = New Queue(Of T)
				Dim LastParam As IEquivalentParameter(Of T) = Nothing
				Dim isFirst As Boolean = True
				Do While _Parameters.Count > 0
					Dim Param = _Parameters.Dequeue
					Dim parmEq = TryCast(Param, IEquivalentParameter(Of T))
					If isFirst OrElse parmEq Is Nothing Then
						Params.Enqueue(Param)
						isFirst = False
						LastParam = parmEq
					Else
						' try to compress.
						' compare to the last "equivalent" parameter we've seen.
						If LastParam?.EquivalentParameter(Param) Then
							' equivalent to a parameter we've already seen; don't bother
							LastParam = parmEq
						Else
							' not equivalent to one we've seen so far... it could be equivalent to one we've previous dropped
							' but we couldn't have seen it yet because the type comparison routine is not necessarily symetrical.
							' e.g., if type X knows that it's only equivalent to type X, and type Y knows that it's equivalent
							' to type X, then we have to compare with ALL previous parameters. For now, we won't go that far.
							Params.Enqueue(Param)
							' A parameter that does not implement the interface leaves this
							' Nothing, so the next parameter is always kept.
							LastParam = parmEq
						End If
					End If
				Loop
			Else
				' if we're not coalescing parameters, create headroom for more parameters on the queue.
				' this is important because the action may lead to more calls to this action
				' before we're done processing.
				Params = New Queue(Of T)(_Parameters)
				' The queue is emptied so that calls made by the action itself land in a fresh
				' queue for the next run.
				_Parameters.Clear()
			End If

		End SyncLock

		' An exception stops the batch, and the remaining parameters in Params are dropped.
		Try
			Do While Params.Count > 0
				Dim Parameter = Params.Dequeue
				' Each constructor sets only one of the two delegates.
				If _Action IsNot Nothing Then
					_Action(Parameter)
				ElseIf _AsyncAction IsNot Nothing Then
					Await _AsyncAction(Parameter).ConfigureAwait(Not NoMarshalToCallerThreadContext)
				End If
			Loop
		Catch ex As Exception
			_Trace.Warning(ex, "Error running repeatable action.")
			RaiseEvent ExceptionOccurred(Me, ex)
		Finally
			Dim RerunAfterThrottle As Boolean
			SyncLock _Lock
				_IsRunning = False
				' The throttle is measured from the end of a run, not from its start.
				_LastCall = Stopwatch.StartNew
				If _IsQueued Then
					_IsWaiting = True
					_IsQueued = False
					RerunAfterThrottle = True
				End If
			End SyncLock

			If RerunAfterThrottle Then
				' A queued rerun always waits the full ThrottleMS.
				CallWorkAsync(ThrottleMS, False)
			End If
		End Try
	End Function

	' call type for internal use only.
	Private Enum CallTypes
		Delayed
		Throttled
	End Enum

#Region "IDisposable Support"
	''' <summary>
	''' Only pending waits are cancelled, and a run in progress finishes. After this, later calls
	''' leave _IsWaiting set and never run.
	''' </summary>
	Public Sub Dispose() Implements IDisposable.Dispose
		_CancellationSource.Cancel()
	End Sub
#End Region
End Class
End Namespace
