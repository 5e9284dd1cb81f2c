' Defines listener classes that run an asynchronous callback for incoming message args, a registry
' that ties listeners to the lifetime of an owner object, and a value type naming a message scope.
' Each listener's constructor stores the callback, optionally captures the current synchronization
' context, and then passes itself and a scope to MessageAsync.Listen. When a message arrives,
' ReceivedMessageAsync checks that the args have the right type, and for the instance-bound
' variant the right sender. It then awaits the callback, either directly or marshalled onto the
' captured context. Dispose clears the callback, so later messages are ignored.
Imports BelviRo.Messaging.Args
Imports System.Collections.Concurrent
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Serilog

Namespace Messaging

    ''' <summary>
    ''' Listener that only reacts to messages raised by one particular sender object, in addition to
    ''' filtering by args type.
    ''' </summary>
    Public Class MessageListenerAsync(Of TInstance As Class, TMessageArgs As MessageArgs(Of TInstance))
        Implements IAsyncMessageListener
        Implements IDisposable

        Private Shared Property Logger As ILogger = Log.Logger.ForContext(Of MessageListenerAsync(Of TMessageArgs))()

        ''' <summary>
        ''' Set to Nothing by Dispose; every delivery path checks it first, so a disposed listener
        ''' silently drops messages.
        ''' </summary>
        Private _Func As Func(Of TMessageArgs, Task)
        ''' <summary>
        ''' Stays Nothing when context capture was not requested or when no context was current at
        ''' construction time, which selects the direct-call path.
        ''' </summary>
        Private _SyncContext As SynchronizationContext
        ''' <summary>
        ''' Compared by reference against each message's Sender.
        ''' </summary>
        Private _Instance As TInstance

        ''' <summary>
        ''' Captures SynchronizationContext.Current at construction, so the context used for
        ''' callbacks is the one of the constructing thread, not the sending thread.
        ''' </summary>
        <Obsolete("Use a MessageSender.CreateListener... instead.")>
        Friend Sub New(Instance As TInstance, MessageSender As IMessageSender, Func As Func(Of TMessageArgs, Task), Optional UseSynchronizationContext As Boolean = False)
            _Func = Func
            _Instance = Instance
            If UseSynchronizationContext Then
                _SyncContext = SynchronizationContext.Current
            End If
            MessageAsync.Listen(Me, MessageSender.MessageScope)
        End Sub

        Public Sub New(Instance As TInstance, Scope As String, Func As Func(Of TMessageArgs, Task), Optional UseSynchronizationContext As Boolean = False)
            _Func = Func
            _Instance = Instance
            If UseSynchronizationContext Then
                _SyncContext = SynchronizationContext.Current
            End If
            MessageAsync.Listen(Me, Scope)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Func = Nothing
        End Sub

        Public Async Function ReceivedMessageAsync(Args As MessageArgs) As Task Implements IAsyncMessageListener.ReceivedMessageAsync
            If _Func Is Nothing Then Return
            Dim casted = TryCast(Args, TMessageArgs)
            ' A message is delivered only if it has the right type and its Sender is the very
            ' object stored at construction. Anything else, including a correctly typed message
            ' from another sender, goes to the warning branch.
            If TypeOf Args Is TMessageArgs AndAlso casted IsNot Nothing AndAlso casted.Sender Is _Instance Then
                If _SyncContext IsNot Nothing Then
                    ' Post returns immediately, so this task carries the callback's completion or
                    ' exception back to the awaiting caller.
                    Dim tcs As New TaskCompletionSource(Of Boolean)()
                    ' Post requires a plain delegate, so the callback runs in an Async Sub. Every
                    ' exception is caught and placed on the task instead of escaping the Sub.
                    Dim asyncFunc = Async Sub()
                                        Try
                                            ' Copied to a local because Dispose may clear the
                                            ' field between the earlier check and this queued call
                                            ' on the context.
                                            Dim func = _Func
                                            If func IsNot Nothing Then Await func(casted)
                                            tcs.SetResult(True)
                                        Catch ex As Exception
                                            tcs.SetException(ex)
                                        End Try
                                    End Sub
                    ' Queues the callback on the captured context, for example a UI thread, and
                    ' the caller resumes once it has finished.
                    _SyncContext.Post(Sub(a) asyncFunc(), Nothing)
                    Await tcs.Task
                Else
                    Await _Func?.Invoke(casted)
                End If
            Else
                Logger.Warning("Received async message of type '{MessageType}' but expected '{ExpectedType}'. Message not delivered.", Args.GetType(), GetType(TMessageArgs))
            End If
        End Function

    End Class

    ''' <summary>
    ''' Type-only variant: any message whose args are a TMessageArgs is delivered, whoever sent it.
    ''' </summary>
    Public Class MessageListenerAsync(Of TMessageArgs As MessageArgs)
        Implements IAsyncMessageListener
        Implements IDisposable

        Private Shared Property Logger As ILogger = Log.Logger.ForContext(Of MessageListenerAsync(Of TMessageArgs))()

        Private _Func As Func(Of TMessageArgs, Task)
        Private _SyncContext As SynchronizationContext

        <Obsolete("Use a MessageSender.CreateListener... instead.")>
        Friend Sub New(MessageSender As IMessageSender, Func As Func(Of TMessageArgs, Task), Optional UseSynchronizationContext As Boolean = False)
            _Func = Func
            If UseSynchronizationContext Then
                _SyncContext = SynchronizationContext.Current
            End If
            MessageAsync.Listen(Me, MessageSender.MessageScope)
        End Sub

        Public Sub New(Scope As String, Func As Func(Of TMessageArgs, Task), Optional UseSynchronizationContext As Boolean = False)
            _Func = Func
            If UseSynchronizationContext Then
                _SyncContext = SynchronizationContext.Current
            End If
            MessageAsync.Listen(Me, Scope)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _Func = Nothing
        End Sub

        Public Async Function ReceivedMessageAsync(Args As MessageArgs) As Task Implements IAsyncMessageListener.ReceivedMessageAsync
            If _Func Is Nothing Then Return
            ' Derived args types also pass this check, so a listener for a base args type receives
            ' messages of all its subclasses.
            If TypeOf Args Is TMessageArgs Then
                If _SyncContext IsNot Nothing Then
                    Dim tcs As New TaskCompletionSource(Of Boolean)()
                    Dim asyncFunc = Async Sub()
                                        Try
                                            Dim func = _Func
                                            If func IsNot Nothing Then Await func(DirectCast(Args, TMessageArgs))
                                            tcs.SetResult(True)
                                        Catch ex As Exception
                                            tcs.SetException(ex)
                                        End Try
                                    End Sub
                    _SyncContext.Post(Sub(a) asyncFunc(), Nothing)
                    Await tcs.Task
                Else
                    Await _Func?.Invoke(DirectCast(Args, TMessageArgs))
                End If
            Else
                Logger.Warning("Received async message of type '{MessageType}' but expected '{ExpectedType}'. Message not delivered.", Args.GetType(), GetType(TMessageArgs))
            End If
        End Function

    End Class

    ''' <summary>
    ''' Keeps listeners reachable for as long as an owner object lives, without the registry itself
    ''' keeping the owner alive.
    ''' </summary>
    Public Class MessageListenerPins

        ''' <summary>
        ''' A ConditionalWeakTable holds its keys weakly and its values only while the key is alive.
        ''' Once the owner is collected, its list and the listeners in it can be collected too.
        ''' </summary>
        Private Shared ReadOnly _Pins As New ConditionalWeakTable(Of Object, List(Of IMessageListener))
        Private Shared ReadOnly _PinsAsync As New ConditionalWeakTable(Of Object, List(Of IAsyncMessageListener))

        ''' <summary>
        ''' Finds the owner's list or creates it, then appends. Pinning the same listener twice
        ''' stores it twice.
        ''' </summary>
        Friend Shared Sub Pin(MessageListener As IMessageListener, PinTo As Object)
            SyncLock _Pins
                Dim fetched As List(Of IMessageListener) = Nothing
                If Not _Pins.TryGetValue(PinTo, fetched) Then
                    fetched = New List(Of IMessageListener)
                    _Pins.Add(PinTo, fetched)
                End If
                fetched.Add(MessageListener)
            End SyncLock
        End Sub

        Friend Shared Sub Pin(AsyncMessageListener As IAsyncMessageListener, PinTo As Object)
            SyncLock _PinsAsync
                Dim fetched As List(Of IAsyncMessageListener) = Nothing
                If Not _PinsAsync.TryGetValue(PinTo, fetched) Then
                    fetched = New List(Of IAsyncMessageListener)
                    _PinsAsync.Add(PinTo, fetched)
                End If
                fetched.Add(AsyncMessageListener)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns False when the owner has no entry. Otherwise it reports whether List.Remove
        ''' found the listener, which removes one occurrence only. An emptied list is dropped, so
        ''' every entry in the table has at least one listener.
        ''' </summary>
        Friend Shared Function Unpin(MessageListener As IMessageListener, PinTo As Object) As Boolean
            SyncLock _Pins
                Dim fetched As List(Of IMessageListener) = Nothing
                If Not _Pins.TryGetValue(PinTo, fetched) Then Return False
                Dim removeResult = fetched.Remove(MessageListener)
                If fetched.Count = 0 Then
                    _Pins.Remove(PinTo)
                End If
                Return removeResult
            End SyncLock
        End Function

        Friend Shared Function Unpin(AsyncMessageListener As IAsyncMessageListener, PinTo As Object) As Boolean
            SyncLock _PinsAsync
                Dim fetched As List(Of IAsyncMessageListener) = Nothing
                If Not _PinsAsync.TryGetValue(PinTo, fetched) Then Return False
                Dim removeResult = fetched.Remove(AsyncMessageListener)
                If fetched.Count = 0 Then
                    _PinsAsync.Remove(PinTo)
                End If
                Return removeResult
            End SyncLock
        End Function

        ''' <summary>
        ''' Handles the synchronous and asynchronous tables one after the other, each under its own
        ''' lock. Listeners that do not implement IDisposable are only unpinned.
        ''' </summary>
        Public Shared Sub UnpinAndDisposeAll(PinTo As Object)
            SyncLock _Pins
                Dim fetched As List(Of IMessageListener) = Nothing
                If _Pins.TryGetValue(PinTo, fetched) Then
                    For Each m In fetched
                        Dim mds = TryCast(m, IDisposable)
                        If mds IsNot Nothing Then
                            mds.Dispose()
                        End If
                    Next
                End If
                ' Runs whether or not an entry was found. Removing a missing key just returns
                ' False.
                _Pins.Remove(PinTo)
            End SyncLock
            SyncLock _PinsAsync
                Dim fetched As List(Of IAsyncMessageListener) = Nothing
                If _PinsAsync.TryGetValue(PinTo, fetched) Then
                    For Each m In fetched
                        Dim mds = TryCast(m, IDisposable)
                        If mds IsNot Nothing Then
                            mds.Dispose()
                        End If
                    Next
                End If
                _PinsAsync.Remove(PinTo)
            End SyncLock
        End Sub

    End Class

    ''' <summary>
    ''' Identifies a message channel by a container name and an event name, compared by value.
    ''' </summary>
    Public Class MessageScope

        Private ReadOnly _ContainerName As String
        Private ReadOnly _EventName As String

        Public ReadOnly Property ContainerName As String
            Get
                Return _ContainerName
            End Get
        End Property

        Public ReadOnly Property EventName As String
            Get
                Return _EventName
            End Get
        End Property

        Private Sub New(containerType As Type, eventName As String)
            ' Uses the namespace-qualified type name, so equal simple names in different
            ' namespaces give different scopes.
            _ContainerName = containerType.FullName
            _EventName = eventName
        End Sub

        Public Sub New(containerName As String, eventName As String)
            _ContainerName = containerName
            _EventName = eventName
        End Sub

        <Obsolete("Use a MessageSender instead.")>
        Public Shared Function Create(containerType As Type, eventName As String) As MessageScope
            Return New MessageScope(containerType, eventName)
        End Function

        <Obsolete("Use a MessageSender instead.")>
        Public Shared Function Create(Of T)(eventName As String) As MessageScope
            Return New MessageScope(GetType(T), eventName)
        End Function

        ''' <summary>
        ''' Lets a scope be passed wherever a string is expected. For container "App.Form" and event
        ''' "Closed" the string is "App.Form~Closed".
        ''' </summary>
        Public Shared Widening Operator CType(scope As MessageScope) As String
            Return scope.ToString
        End Operator

        ''' <summary>
        ''' Compares the two name fields, so two separately built scopes with equal names are equal.
        ''' </summary>
        Public Shared Operator =(scope1 As MessageScope, scope2 As MessageScope) As Boolean
            Return scope1._ContainerName = scope2._ContainerName AndAlso scope1._EventName = scope2._EventName
        End Operator

        Public Shared Operator <>(scope1 As MessageScope, scope2 As MessageScope) As Boolean
            Return Not (scope1 = scope2)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            ' Requires the exact runtime type MessageScope, so an instance of a derived class
            ' never equals a MessageScope.
            If obj.GetType IsNot GetType(MessageScope) Then Return False
            Return Me = CType(obj, MessageScope)
        End Function

        ''' <summary>
        ''' XOR of the two string hashes. Swapping container and event gives the same hash, and
        ''' equal container and event names give 0. This is allowed because equal hashes do not
        ''' imply equal scopes.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return _ContainerName.GetHashCode Xor _EventName.GetHashCode
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("{0}~{1}", _ContainerName, _EventName)
        End Function

    End Class

End Namespace
