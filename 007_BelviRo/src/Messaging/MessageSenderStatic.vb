' Sends and listens for messages that belong to a type rather than an instance, with a
' caller-chosen MessageArgs subtype as payload. MessageScope comes from the non-generic
' MessageSenderStatic base built from StaticType and Name. Each send goes to Message.Broadcast or
' MessageAsync.BroadcastAsync with that scope, and listeners are built from this sender alone,
' with no sender instance.
Namespace Messaging
	Public Class MessageSenderStatic(Of TMessageArgs As Messaging.Args.MessageArgs)
		Inherits MessageSenderStatic

		Public Sub New(StaticType As Type, Name As String)
			MyBase.New(StaticType, Name)
		End Sub

		Public Sub SendMessage(Args As TMessageArgs)
			' Args is broadcast as given, so the caller builds the whole payload.
			Message.Broadcast(MessageScope, Args)
		End Sub

		Public Function CreateListener(Action As Action(Of TMessageArgs),
								Optional UseSynchronizationContext As Boolean = False) As MessageListener(Of TMessageArgs)

			Return New MessageListener(Of TMessageArgs)(Me, Action, UseSynchronizationContext)

		End Function

		Public Sub AttachListener(AttachTo As Object,
								  Action As Action(Of TMessageArgs),
								  Optional UseSynchronizationContext As Boolean = False)

			Dim Listener As New MessageListener(Of TMessageArgs)(Me, Action, UseSynchronizationContext)

			' The listener is pinned to AttachTo rather than returned, so only the pin refers to
			' it from here.
			MessageListenerPins.Pin(Listener, AttachTo)

		End Sub

		Public Sub AttachListenerAsync(AttachTo As Object,
									   Func As Func(Of TMessageArgs, Task),
									   Optional UseSynchronizationContext As Boolean = False)

			Dim Listener = New MessageListenerAsync(Of TMessageArgs)(Me, Func, UseSynchronizationContext)

			MessageListenerPins.Pin(Listener, AttachTo)

		End Sub

		Public Async Function SendMessageAsync(Args As TMessageArgs) As Task
			Await MessageAsync.BroadcastAsync(MessageScope, Args)
		End Function

		Public Async Function CreateListenerAsync(Func As Func(Of TMessageArgs, Task),
										   Optional UseSynchronizationContext As Boolean = False) As Task(Of MessageListenerAsync(Of TMessageArgs))

			' Nothing is awaited, so the returned task is already complete.
			Return New MessageListenerAsync(Of TMessageArgs)(Me, Func, UseSynchronizationContext)

		End Function


	End Class
End Namespace
