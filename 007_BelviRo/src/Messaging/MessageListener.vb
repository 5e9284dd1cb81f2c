' Two generic listener classes register with Message for one scope and hand each incoming
' MessageArgs of the expected type to a stored delegate. If asked at construction, they capture
' the current SynchronizationContext and Post the call there; otherwise the delegate runs on the
' broadcasting thread. The first class also drops messages whose Sender is not the instance it was
' built for. Pin records one target through MessageListenerPins, and Dispose releases that pin and
' clears the delegate so later messages are ignored.
Imports System.Threading
Imports BelviRo.Messaging
Imports BelviRo.Messaging.Args
Imports Serilog

Namespace Messaging
''' <summary>
''' Delivers only messages whose Sender is the given instance.
''' </summary>
Public Class MessageListener(Of TInstance As Class, TMessageArgs As MessageArgs(Of TInstance))
	Implements IMessageListener, IDisposable

	Private Shared Property Logger As ILogger = Log.Logger.ForContext(Of MessageListener(Of TInstance, TMessageArgs))
	Private _Action As Action(Of TMessageArgs)
	Private ReadOnly _SyncContext As SynchronizationContext
	Private ReadOnly _Instance As TInstance

	<Obsolete("Use a MessageSender.CreateListener... instead.")>
	Public Sub New(Instance As TInstance, MessageSender As IMessageSender, Action As Action(Of TMessageArgs), Optional UseSynchronizationContext As Boolean = False)
		_Action = Action
		_Instance = Instance
		' If SynchronizationContext.Current is Nothing at this point, calls run directly on the
		' broadcasting thread.
		If UseSynchronizationContext Then _SyncContext = SynchronizationContext.Current
		' Fields are set before Listen, so a message arriving right after registration already
		' sees the action and context.
		Message.Listen(Me, MessageSender.MessageScope)
	End Sub

	Public Sub New(Instance As TInstance, Scope As String, Action As Action(Of TMessageArgs), Optional UseSynchronizationContext As Boolean = False)
		_Action = Action
		_Instance = Instance
		If UseSynchronizationContext Then _SyncContext = SynchronizationContext.Current
		Message.Listen(Me, Scope)
	End Sub

	Public Sub ReceivedMessage(Args As MessageArgs) Implements IMessageListener.ReceivedMessage
		If _Action IsNot Nothing Then
			Dim FilteredArgs = TryCast(Args, TMessageArgs)
			' A message of the wrong type gets a warning, while one of the right type from another
			' sender is dropped silently below.
			If TypeOf Args Is TMessageArgs AndAlso FilteredArgs IsNot Nothing Then

				' Compares by reference, not by equality.
				If FilteredArgs.Sender Is _Instance Then
					'The message was sent by this object instance, so it's about this instance.
					If _SyncContext IsNot Nothing Then
						'Marshal this call to the thread that was active when we started listening.
						_SyncContext.Post(
							Sub()
								' _Action is read again when the posted call runs, so a Dispose in
								' between drops the message.
								_Action?.Invoke(FilteredArgs)
							End Sub, Nothing)
					Else
						'Call Me Now.
						_Action?.Invoke(FilteredArgs)
					End If
				End If
			Else
				'Log as a Warning.
				Logger.Warning("Received message of type '{MessageType}' but expected '{ExpectedType}'. Message not delivered.", Args.GetType, GetType(TMessageArgs))
			End If
		End If
	End Sub

	''' <summary>Not type-safe. Use in DI system. This is a Pin.</summary>
	Private _PinnedTo As Object
	<Obsolete("Use AttachListener... instead of pinning.")>
	Public Sub Pin(PinTo As Object) Implements IMessageListener.Pin
		If PinTo Is Nothing Then Throw New ArgumentNullException(NameOf(PinTo))

		' Only the first Pin takes effect; later targets are ignored.
		If _PinnedTo Is Nothing Then
			_PinnedTo = PinTo
			MessageListenerPins.Pin(Me, PinTo)
		End If
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If _PinnedTo IsNot Nothing Then
			MessageListenerPins.Unpin(Me, _PinnedTo)
			_PinnedTo = Nothing
		End If

		' Dispose does not unregister from Message here; a cleared _Action just turns
		' ReceivedMessage into a no-op.
		_Action = Nothing
	End Sub
End Class

''' <summary>
''' Same as the class above but without any Sender filter.
''' </summary>
Public Class MessageListener(Of TMessageArgs As MessageArgs)
	Implements IMessageListener, IDisposable

	Private Shared Property Logger As ILogger = Log.Logger.ForContext(Of MessageListener(Of TMessageArgs))
	Private _Action As Action(Of TMessageArgs)
	Private ReadOnly _SyncContext As SynchronizationContext

	<Obsolete("Use a MessageSender.CreateListener... instead.")>
	Public Sub New(MessageSender As IMessageSender, Action As Action(Of TMessageArgs), Optional UseSynchronizationContext As Boolean = False)
		_Action = Action
		If UseSynchronizationContext Then _SyncContext = SynchronizationContext.Current
		Message.Listen(Me, MessageSender.MessageScope)
	End Sub

	Public Sub New(Scope As String, Action As Action(Of TMessageArgs), Optional UseSynchronizationContext As Boolean = False)
		_Action = Action
		If UseSynchronizationContext Then _SyncContext = SynchronizationContext.Current
		Message.Listen(Me, Scope)
	End Sub

	Public Sub ReceivedMessage(Args As MessageArgs) Implements IMessageListener.ReceivedMessage
		If _Action IsNot Nothing Then
			If TypeOf Args Is TMessageArgs Then
				If _SyncContext IsNot Nothing Then
					'Marshal the call to the original thread that was active when Listen was called.
					_SyncContext.Post(
						Sub()
							' DirectCast cannot fail here because of the TypeOf check.
							_Action?.Invoke(DirectCast(Args, TMessageArgs))
						End Sub, Nothing)
				Else
					_Action?.Invoke(DirectCast(Args, TMessageArgs))
				End If
			Else
				'Log as a Warning.
				Logger.Warning("Received message of type '{MessageType}' but expected '{ExpectedType}'. Message not delivered.", Args.GetType, GetType(TMessageArgs))
			End If
		End If
	End Sub

	''' <summary>Not type-safe. Use in DI system. This is a Pin.</summary>
	Private _PinnedTo As Object
	<Obsolete("Use AttachListener... instead of pinning.")>
	Public Sub Pin(PinTo As Object) Implements IMessageListener.Pin
		If PinTo Is Nothing Then Throw New ArgumentNullException(NameOf(PinTo))

		If _PinnedTo Is Nothing Then
			_PinnedTo = PinTo
			MessageListenerPins.Pin(Me, PinTo)
		End If
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		If _PinnedTo IsNot Nothing Then
			MessageListenerPins.Unpin(Me, _PinnedTo)
			_PinnedTo = Nothing
		End If

		' Once cleared, any call already posted to the context also skips invoking the action.
		_Action = Nothing
	End Sub
End Class
End Namespace
