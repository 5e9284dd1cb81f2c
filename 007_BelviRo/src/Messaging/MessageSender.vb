' Creates and broadcasts messages tied to an instance type. The constructor builds one
' MessageScope from the full name of TInstance and the given Name, and every send and listener on
' this object uses that scope. Sends wrap the sender in MessageArgs(Of TInstance) and pass it to
' Message.Broadcast or MessageAsync.BroadcastAsync. Listeners are built from the sender, this
' MessageSender and the callback.
Namespace Messaging
	Public Class MessageSender(Of TInstance As Class)
		Implements IMessageSender
		Public ReadOnly Property MessageScope As MessageScope Implements IMessageSender.MessageScope
		Public Sub New(Name As String)
			MyBase.New()

			' For example, TInstance App.Document with Name "Saved" gives a scope from
			' "App.Document" and "Saved"; it is set once here and only read afterwards.
			MessageScope = New MessageScope(GetType(TInstance).FullName, Name)
		End Sub

		Public Sub SendMessage(Sender As TInstance)
			Message.Broadcast(MessageScope, New Messaging.Args.MessageArgs(Of TInstance)(Sender))
		End Sub

		Public Function CreateListener(Sender As TInstance,
										Action As Action(Of Messaging.Args.MessageArgs(Of TInstance)),
										Optional UseSynchronizationContext As Boolean = False) As MessageListener(Of TInstance, Messaging.Args.MessageArgs(Of TInstance))

			Return New MessageListener(Of TInstance, Messaging.Args.MessageArgs(Of TInstance))(Sender, Me, Action, UseSynchronizationContext)

		End Function

		Public Sub AttachListener(AttachTo As Object,
								  Sender As TInstance,
								  Action As Action(Of Messaging.Args.MessageArgs(Of TInstance)),
								  Optional UseSynchronizationContext As Boolean = False)

			' The listener goes to MessageListenerPins.Pin with AttachTo instead of being
			' returned, so the caller holds no reference to it; CreateListener returns one
			' instead.
			Dim Listener As New MessageListener(Of TInstance, Messaging.Args.MessageArgs(Of TInstance))(Sender, Me, Action, UseSynchronizationContext)

			MessageListenerPins.Pin(Listener, AttachTo)

		End Sub

		Public Sub AttachListenerAsync(AttachTo As Object,
									   Sender As TInstance,
									   Func As Func(Of Messaging.Args.MessageArgs(Of TInstance), Task),
									   Optional UseSynchronizationContext As Boolean = False)

			Dim Listener = New MessageListenerAsync(Of TInstance, Messaging.Args.MessageArgs(Of TInstance))(Sender, Me, Func, UseSynchronizationContext)

			MessageListenerPins.Pin(Listener, AttachTo)

		End Sub

		Public Async Function SendMessageAsync(Sender As TInstance) As Task
			Await MessageAsync.BroadcastAsync(MessageScope, New Messaging.Args.MessageArgs(Of TInstance)(Sender))
		End Function

		Public Async Function CreateListenerAsync(Sender As TInstance,
										   Func As Func(Of Messaging.Args.MessageArgs(Of TInstance), Task),
										   Optional UseSynchronizationContext As Boolean = False) As Task(Of MessageListenerAsync(Of TInstance, Messaging.Args.MessageArgs(Of TInstance)))

			' Nothing is awaited, so the listener is built synchronously and the returned task is
			' already complete.
			Return New MessageListenerAsync(Of TInstance, Messaging.Args.MessageArgs(Of TInstance))(Sender, Me, Func, UseSynchronizationContext)

		End Function

	End Class


End Namespace
