Imports BelviRo.Messaging.Args

Namespace Messaging

    ''' <summary>A sender of messages in one scope; its listeners listen in that scope.</summary>
    Public Interface IMessageSender

        ReadOnly Property MessageScope As MessageScope

    End Interface

    ''' <summary>A sender whose messages carry no sender, so its listeners take no arguments.</summary>
    Public Interface IStaticMessageSender
        Inherits IMessageSender

        Sub SendMessage()
        Function CreateListener(Action As Action, Optional UseSynchronizationContext As Boolean = False) As MessageListener(Of MessageArgs)
        Sub AttachListener(AttachTo As Object, Action As Action, Optional UseSynchronizationContext As Boolean = False)
        Sub AttachListenerAsync(AttachTo As Object, Func As Func(Of Task), Optional UseSynchronizationContext As Boolean = False)
        Function SendMessageAsync() As Task
        Function CreateListenerAsync(Func As Func(Of Task), Optional UseSynchronizationContext As Boolean = False) As Task(Of MessageListenerAsync(Of MessageArgs))

    End Interface

    ''' <summary>A listener that <see cref="Message.Broadcast"/> reaches.</summary>
    Public Interface IMessageListener

        Sub ReceivedMessage(Args As MessageArgs)

        ''' <summary>Keeps the listener alive as long as PinTo lives.</summary>
        Sub Pin(PinTo As Object)

    End Interface

    ''' <summary>A listener that <see cref="MessageAsync.BroadcastAsync"/> reaches; the broadcast awaits its task.</summary>
    Public Interface IAsyncMessageListener

        Function ReceivedMessageAsync(Args As MessageArgs) As Task

    End Interface

End Namespace
