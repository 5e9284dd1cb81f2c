Imports System.Runtime.CompilerServices
Imports BelviRo.Messaging
Imports BelviRo.Messaging.Args

Public Class MessagingTests

    ''' <summary>
    ''' An empty sender type; a listener bound to one Pinger object gets only the messages whose
    ''' sender is that object.
    ''' </summary>
    Public Class Pinger
    End Class

    ''' <summary>
    ''' Hands the sending Pinger to MessageArgs(Of Pinger), and instance-bound listeners are matched
    ''' against that sender.
    ''' </summary>
    Public Class PingArgs
        Inherits MessageArgs(Of Pinger)
        Public Sub New(Sender As Pinger)
            MyBase.New(Sender)
        End Sub
    End Class

    <Fact>
    Public Sub SenderReachesItsOwnScopeAndInstanceOnly()
        Dim Sender As New MessageSender(Of Pinger, PingArgs)("Ping1")
        ' The two senders have different scope names, so L3 on Other never receives Sender's
        ' messages.
        Dim Other As New MessageSender(Of Pinger, PingArgs)("Ping1Other")
        Dim P1 As New Pinger, P2 As New Pinger
        Dim Got As New List(Of String)
        ' L1 is bound to P1 and L2 to no instance, so the send from P1 reaches both and the send
        ' from P2 reaches only L2, giving p1, any, any.
        Dim L1 = Sender.CreateListener(P1, Sub(a) Got.Add("p1"))
        Dim L2 = Sender.CreateListener(Sub(a) Got.Add("any"))
        Dim L3 = Other.CreateListener(Sub(a) Got.Add("other"))
        Sender.SendMessage(New PingArgs(P1))
        Sender.SendMessage(New PingArgs(P2))
        Assert.Equal({"p1", "any", "any"}, Got)
        ' The scope text is the full name of the sender type, a tilde, then the scope name given
        ' to the constructor.
        Assert.Equal(GetType(Pinger).FullName & "~Ping1", Sender.MessageScope.ToString)
        ' Keeps the listeners reachable until the asserts are done; the pinning test below shows
        ' that a listener nobody holds can be collected and then stops receiving.
        GC.KeepAlive(L1) : GC.KeepAlive(L2) : GC.KeepAlive(L3)
    End Sub

    <Fact>
    Public Async Function AsyncSendAwaitsAsyncListeners() As Task
        Dim Sender As New MessageSender(Of Pinger, PingArgs)("Ping2")
        Dim P As New Pinger
        Dim Done = False
        ' Done is set only after the delay, so seeing it True right after the awaited send shows
        ' that SendMessageAsync waited for the async listener.
        Dim L = Await Sender.CreateListenerAsync(P, Async Function(a)
                                                         Await Task.Delay(50)
                                                         Done = True
                                                     End Function)
        Await Sender.SendMessageAsync(New PingArgs(P))
        Assert.True(Done)
        GC.KeepAlive(L)
    End Function

    ''' <summary>
    ''' NoInlining keeps these listeners out of the test's own frame, so after Listen returns the
    ''' test holds no reference to them.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub Listen(Sender As MessageSenderStatic, Owner As Object, Counts As Integer())
        ' The returned listener is dropped, so nothing keeps it alive.
        Sender.CreateListener(Sub() Counts(0) += 1)
        ' AttachListener pins the listener to Owner, so it lives as long as Owner does.
        Sender.AttachListener(Owner, Sub() Counts(1) += 1)
    End Sub

    <Fact>
    Public Sub PinnedListenersLiveAsLongAsTheirOwner()
        Dim Sender As New MessageSenderStatic(GetType(MessagingTests), "Static1")
        Dim Owner As New Object, Counts = {0, 0}
        Listen(Sender, Owner, Counts)
        ' Collecting, waiting for finalizers and collecting again removes the unreferenced
        ' listener, so the send counts only the pinned one: 0, 1.
        GC.Collect() : GC.WaitForPendingFinalizers() : GC.Collect()
        Sender.SendMessage()
        Assert.Equal({0, 1}, Counts)
        ' Once Owner's pins are released and disposed, the second send reaches no listener and the
        ' counts stay 0, 1.
        MessageListenerPins.UnpinAndDisposeAll(Owner)
        Sender.SendMessage()
        Assert.Equal({0, 1}, Counts)
    End Sub

    <Fact>
    Public Sub StaticSenderOfArgsDeliversTheArgs()
        Dim Sender As New MessageSenderStatic(Of MessageArgs)(GetType(MessagingTests), "Static2")
        Dim Got As String = Nothing
        ' The listener gets the args with Scope filled in by the sender, so Got becomes "hi@"
        ' followed by the sender's scope text.
        Dim L = Sender.CreateListener(Sub(a As MessageArgs) Got = a.Message & "@" & a.Scope)
        Sender.SendMessage(New MessageArgs("hi"))
        Assert.Equal("hi@" & Sender.MessageScope.ToString, Got)
        GC.KeepAlive(L)
    End Sub

    <Fact>
    Public Sub BroadcastToAnEmptyScopeThrows()
        ' Broadcasting to an empty scope name throws ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() Message.Broadcast("", New MessageArgs))
    End Sub

End Class
