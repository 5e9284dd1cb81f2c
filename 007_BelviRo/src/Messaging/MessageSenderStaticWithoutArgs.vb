' Defines a message sender whose messages carry no payload, keyed by a scope built from a static
' type's full name and a name. Sending broadcasts MessageArgs.Empty on that scope, synchronously
' or through the async broadcaster. The listener methods wrap a parameterless action or
' task-returning function in a listener of MessageArgs that ignores the argument it receives. The
' Attach variants create the same listener and pin it to a caller-supplied object rather than
' returning it.
Imports BelviRo.Messaging.Args

Namespace Messaging
  Public Class MessageSenderStatic : Implements IStaticMessageSender

    Private _MessageScope As MessageScope
    Public ReadOnly Property MessageScope As MessageScope Implements IMessageSender.MessageScope
      Get
        Return _MessageScope
      End Get
    End Property

    Public Sub New(
        StaticType As System.Type,
        Name As String
        )
      ' StaticType must not be Nothing, since its FullName is read here to build the scope once
      ' for the sender's lifetime.
      _MessageScope = New MessageScope(StaticType.FullName, Name)
    End Sub

    Public Sub SendMessage() Implements IStaticMessageSender.SendMessage
      Message.Broadcast(MessageScope, MessageArgs.Empty)
    End Sub

    Public Function CreateListener(
        Action As System.Action,
        Optional UseSynchronizationContext As Boolean = False
        ) As MessageListener(Of MessageArgs) Implements IStaticMessageSender.CreateListener
      ' The lambda discards the MessageArgs argument. Action is only invoked when a message
      ' arrives, so a Nothing Action fails then, not here.
      Return New MessageListener(Of MessageArgs)(Me, Sub(MA) Action.Invoke, UseSynchronizationContext)
    End Function

    Public Sub AttachListener(
        AttachTo As Object,
        Action As System.Action,
        Optional UseSynchronizationContext As Boolean = False
        ) Implements IStaticMessageSender.AttachListener
      MessageListenerPins.Pin(
          New MessageListener(Of MessageArgs)(Me, Sub(MA) Action.Invoke, UseSynchronizationContext),
          AttachTo
          )
    End Sub

    Public Sub AttachListenerAsync(
        AttachTo As Object,
        Func As Func(Of Task),
        Optional UseSynchronizationContext As Boolean = False
        ) Implements IStaticMessageSender.AttachListenerAsync
      MessageListenerPins.Pin(
          New MessageListenerAsync(Of MessageArgs)(Me, Function(MA) Func.Invoke(), UseSynchronizationContext),
          AttachTo
          )
    End Sub

    Public Async Function SendMessageAsync() As Task Implements IStaticMessageSender.SendMessageAsync
      Await MessageAsync.BroadcastAsync(MessageScope, MessageArgs.Empty)
    End Function

    Public Async Function CreateListenerAsync(
        Func As Func(Of Task),
        Optional UseSynchronizationContext As Boolean = False
        ) As Task(Of MessageListenerAsync(Of MessageArgs)) Implements IStaticMessageSender.CreateListenerAsync
      ' Although marked Async, this contains no Await, so the returned task is already complete
      ' and holds the new listener.
      Return New MessageListenerAsync(Of MessageArgs)(Me, Function(MA) Func.Invoke(), UseSynchronizationContext)
    End Function

  End Class
End Namespace
