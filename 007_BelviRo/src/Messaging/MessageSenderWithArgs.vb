' Extends the instance-type sender so messages carry a caller-chosen MessageArgs(Of TInstance)
' subtype instead of the base args. The scope comes from the base constructor, so for a given
' TInstance and Name, sends through this class and through the base use the same full name and
' Name. Most methods come in two forms. One takes a Sender and builds a two-parameter listener
' like the base. The other takes none and builds the single-parameter listener also used by the
' static sender. Sync sends go through Message.Broadcast and async ones through
' MessageAsync.BroadcastAsync.
Namespace Messaging
	Public Class MessageSender(Of TInstance As Class, TMessageArgs As Messaging.Args.MessageArgs(Of TInstance))
		Inherits MessageSender(Of TInstance)
		Public Sub New(Name As String)
			MyBase.New(Name)
		End Sub

		Public Sub SendMessage(Args As TMessageArgs)
			' Unlike the base SendMessage, Args is passed through unwrapped, so any extra fields
			' of the subtype stay in what is broadcast.
			Message.Broadcast(MessageScope, Args)
		End Sub

		Public Function CreateListener(Sender As TInstance,
										Action As Action(Of TMessageArgs),
										Optional UseSynchronizationContext As Boolean = False) As MessageListener(Of TInstance, TMessageArgs)

			Return New MessageListener(Of TInstance, TMessageArgs)(Sender, Me, Action, UseSynchronizationContext)

		End Function

		Public Function CreateListener(Action As Action(Of TMessageArgs),
										Optional UseSynchronizationContext As Boolean = False) As MessageListener(Of TMessageArgs)

			' With no Sender, the listener is built from this sender and Action alone.
			Return New MessageListener(Of TMessageArgs)(Me, Action, UseSynchronizationContext)

		End Function

		Public Sub AttachListener(AttachTo As Object,
								  Sender As TInstance,
								  Action As Action(Of TMessageArgs),
								  Optional UseSynchronizationContext As Boolean = False)

			Dim Listener As New MessageListener(Of TInstance, TMessageArgs)(Sender, Me, Action, UseSynchronizationContext)

			' Pinned to AttachTo instead of returned; the caller keeps no reference to the
			' listener.
			MessageListenerPins.Pin(Listener, AttachTo)

		End Sub

		Public Sub AttachListenerAsync(AttachTo As Object,
									   Sender As TInstance,
									   Func As Func(Of TMessageArgs, Task),
									   Optional UseSynchronizationContext As Boolean = False)

			Dim Listener = New MessageListenerAsync(Of TInstance, TMessageArgs)(Sender, Me, Func, UseSynchronizationContext)

			MessageListenerPins.Pin(Listener, AttachTo)

		End Sub

		Public Sub AttachListener(AttachTo As Object,
								  Action As Action(Of TMessageArgs),
								  Optional UseSynchronizationContext As Boolean = False)

			' The same as the overload above but with no Sender, so the single-parameter listener
			' is the one pinned.
			Dim Listener As New MessageListener(Of TMessageArgs)(Me, Action, UseSynchronizationContext)

			MessageListenerPins.Pin(Listener, AttachTo)

		End Sub

		Public Sub AttachListenerAsync(AttachTo As Object,
									   Func As Func(Of TMessageArgs, Task),
									   Optional UseSynchronizationContext As Boolean = False)

			Dim Listener = New MessageListenerAsync(Of TMessageArgs)(Me, Func, UseSynchronizationContext)

			MessageListenerPins.Pin(Listener, AttachTo)

		End Sub


		Public Async Function SendMessageAsync(Args As TMessageArgs) As Task
			' The same Args object goes out as in SendMessage; only the broadcast call is awaited.
			Await MessageAsync.BroadcastAsync(MessageScope, Args)
		End Function

		Public Async Function CreateListenerAsync(Sender As TInstance,
												  Func As Func(Of TMessageArgs, Task),
												  Optional UseSynchronizationContext As Boolean = False) As Task(Of MessageListenerAsync(Of TInstance, TMessageArgs))

			Return New MessageListenerAsync(Of TInstance, TMessageArgs)(Sender, Me, Func, UseSynchronizationContext)

		End Function


		Public Async Function CreateListenerAsync(Func As Func(Of TMessageArgs, Task),
												  Optional UseSynchronizationContext As Boolean = False) As Task(Of MessageListenerAsync(Of TMessageArgs))

			' Nothing is awaited, so the returned task is already complete.
			Return New MessageListenerAsync(Of TMessageArgs)(Me, Func, UseSynchronizationContext)

		End Function

	End Class
End Namespace
