' Keeps a process-wide registry of async listeners keyed by scope string, holding them through
' weak references so that registering does not keep a listener alive. Listen adds one weak
' reference to each requested scope's list and then schedules Cleanup through the shared
' RepeatableAction. BroadcastAsync stamps the scope onto the message, runs Message's synchronous
' broadcaster and then BroadcastWorkAsync, first for the named scope and then for the catch-all ""
' scope. BroadcastWorkAsync copies out the live listeners under the lock, pruning dead entries,
' and then starts and awaits their tasks outside the lock, logging any failures. Every read or
' write of the dictionary happens inside SyncLock _Listeners.
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports BelviRo.Actions
Imports BelviRo.Messaging.Args
Imports Serilog

Namespace Messaging
Public Class MessageAsync
	Private Shared ReadOnly _Logger As ILogger = Log.Logger.ForContext(Of MessageAsync)

	''' <summary>
	''' Maps a scope to its weak listener references; the "" key holds listeners that hear every
	''' broadcast.
	''' </summary>
	Private Shared ReadOnly _Listeners As Dictionary(Of String, List(Of WeakReference(Of IAsyncMessageListener))) = New Dictionary(Of String, List(Of WeakReference(Of IAsyncMessageListener)))

	Shared Sub New()
		' The "" list is created up front and is never removed by Cleanup or BroadcastWorkAsync,
		' even when empty.
		_Listeners.Add("", New List(Of WeakReference(Of IAsyncMessageListener)))
	End Sub
	Public Shared Sub Listen(Listener As IAsyncMessageListener, ParamArray Scopes As String())
		If Scopes Is Nothing OrElse Scopes.Length = 0 Then
			' A listener given no scopes lands in "" and so receives every broadcast.
			Scopes = {""}
		End If

		SyncLock _Listeners
			' One WeakReference is shared by all scopes; registering the same listener twice adds
			' a second entry, so it is called twice per broadcast.
			Dim WRListener As New WeakReference(Of IAsyncMessageListener)(Listener)
			For Each Scope In Scopes
				Dim Listeners As List(Of WeakReference(Of IAsyncMessageListener)) = Nothing
				If Not _Listeners.TryGetValue(Scope, Listeners) Then
					Listeners = New List(Of WeakReference(Of IAsyncMessageListener))
					_Listeners.Add(Scope, Listeners)
				End If
				Listeners.Add(WRListener)
			Next
		End SyncLock

		_CleanupSoon.CallDelayed
	End Sub
	Private Shared ReadOnly _CleanupSoon As New RepeatableAction(AddressOf Cleanup, 60000)
	Private Shared Sub Cleanup()
		Try
			SyncLock _Listeners
				' Removals are queued and applied after the loops, because changing a Dictionary
				' or List while enumerating it throws.
				Dim QueuedForRemoval As New Queue(Of String)
				For Each Pair In _Listeners
					Dim Scope = Pair.Key
					Dim Listeners = Pair.Value
					Dim QueuedForCleanup As New Queue(Of WeakReference(Of IAsyncMessageListener))
					For Each WRListener In Listeners
						Dim Listener As IAsyncMessageListener = Nothing
						If Not WRListener.TryGetTarget(Listener) Then
							QueuedForCleanup.Enqueue(WRListener)
						End If
					Next
					Do While QueuedForCleanup.Count > 0
						Listeners.Remove(QueuedForCleanup.Dequeue)
					Loop
					' Only non-empty scopes with no remaining listeners are dropped; "" stays.
					If Scope <> "" AndAlso Listeners.Count = 0 Then
						QueuedForRemoval.Enqueue(Scope)
					End If
				Next
				Do While QueuedForRemoval.Count > 0
					_Listeners.Remove(QueuedForRemoval.Dequeue)
				Loop
			End SyncLock
		Catch
			'No worries.
		End Try
	End Sub

	Public Shared Async Function BroadcastAsync(Scope As MessageScope, Message As String) As Task
		Await BroadcastAsync(Scope.ToString, New MessageArgs(Message))
	End Function

	<Obsolete("Please use the override containing a MessageScope.")>
	Public Shared Async Function BroadcastAsync(Scope As String, Message As String) As Task
		Await BroadcastAsync(Scope, New MessageArgs(Message))
	End Function

	Public Shared Async Function BroadcastAsync(Scope As MessageScope, Message As MessageArgs) As Task
		Await BroadcastAsync(Scope.ToString, Message)
	End Function

	<Obsolete("Please use the override containing a MessageScope.")>
	Public Shared Async Function BroadcastAsync(Scope As String, Message As MessageArgs) As Task
		' "" is reserved for catch-all listeners; in VB a Nothing string also equals "" here, so
		' Nothing is rejected too.
		If Scope = "" Then
			Throw New ArgumentException("Scope cannot be empty when broadcasting.", NameOf(Scope))
		End If

		If Message Is Nothing Then Message = New MessageArgs
		' Overwrites Scope on the caller's MessageArgs object.
		Message.Scope = Scope

		'Call Message's broadcaster with this scope.
		Messaging.Message.BroadcastWork(Scope, Message)
		' Order per broadcast: synchronous listeners for the scope, async listeners for the scope,
		' then the same two for "".
		Await BroadcastWorkAsync(Scope, Message)

		If Scope <> "" Then
			'Call Message's broadcaster with the generic "" scope.
			Messaging.Message.BroadcastWork("", Message)
			Await BroadcastWorkAsync("", Message)
		End If
	End Function

	Friend Shared Async Function BroadcastWorkAsync(Scope As String, Message As MessageArgs) As Task
		Try
			' Strong copies taken under the lock let listener code run without holding it.
			Dim Listeners As New List(Of IAsyncMessageListener)
			SyncLock _Listeners
				Dim WRListeners As List(Of WeakReference(Of IAsyncMessageListener)) = Nothing
				If _Listeners.TryGetValue(Scope, WRListeners) Then
					Dim QueuedForCleanup As New Queue(Of WeakReference(Of IAsyncMessageListener))
					For Each WRListener In WRListeners
						Dim Listener As IAsyncMessageListener = Nothing
						If WRListener.TryGetTarget(Listener) Then
							Listeners.Add(Listener)
						Else
							QueuedForCleanup.Enqueue(WRListener)
						End If
					Next
					Do While QueuedForCleanup.Any
						WRListeners.Remove(QueuedForCleanup.Dequeue)
					Loop
					If Scope <> "" AndAlso WRListeners.Count = 0 Then
						'This scope has no listeners remaining. We can remove it now.
						_Listeners.Remove(Scope)
					End If
				End If
			End SyncLock
			Dim Tasks As New Queue(Of Task)(Listeners.Count)
			For Each Listener In Listeners
				Try
					' A listener that throws before returning its task is logged and skipped; the
					' others still run.
					Tasks.Enqueue(Listener.ReceivedMessageAsync(Message))
				Catch Ex As Exception
					_Logger.Warning(Ex, "IAsyncMessageListener could not start processing '{Scope}' message.", Message.Scope)
				End Try
			Next
			Dim AllTogether As Task = Nothing
			Try
				AllTogether = Task.WhenAll(Tasks)
				Await AllTogether
			Catch Ex As Exception
				' Await rethrows only one exception, while the WhenAll task's Exception collects
				' every failed listener's exception, so each is logged.
				If AllTogether?.Exception IsNot Nothing Then
					'Log them each individually.
					For Each Item In AllTogether.Exception.InnerExceptions
						_Logger.Warning(Item, "IAsyncMessageListener could not finish processing '{Scope}' message.", Message.Scope)
					Next
				Else
					'No inner exception. Just use the top exception.
					_Logger.Warning(Ex, "{Count} IAsyncMessageListeners could not finish processing '{Scope}' message.", Tasks.Count, Message.Scope)
				End If
			End Try
		Catch
			'No worries.
		End Try

		' Each broadcast also schedules a cleanup pass.
		_CleanupSoon.CallDelayed
	End Function
End Class
End Namespace
