' Keeps a process-wide registry of message listeners keyed by scope text and delivers broadcasts
' to them. Listeners are held only by weak references, so registering does not keep them alive.
' Dead references are pruned during delivery and by Cleanup, which Listen and BroadcastWork
' request through a RepeatableAction. A broadcast reaches its own scope's listeners first and then
' those under the empty key, which acts as a catch-all. The same two steps are also handed to
' MessageAsync in that order.
Imports BelviRo.Actions
Imports Serilog
Namespace Messaging
Public Class Message

    Private Shared _Logger As ILogger = Log.Logger.ForContext(Of Message)
    Private Shared _Listeners As New Dictionary(Of String, List(Of WeakReference(Of IMessageListener)))
    Private Shared _CleanupSoon As New RepeatableAction(AddressOf Cleanup, 60000, Nothing)
    Shared Sub New()
        ' The empty key is created here, and both pruning passes skip removing it, so it stays in
        ' the dictionary even with no listeners.
        _Listeners.Add("", New List(Of WeakReference(Of IMessageListener)))
    End Sub


    Public Shared Sub Listen(ByVal Listener As IMessageListener, ParamArray Scopes() As String)
        ' With no scopes given, the listener goes under the empty key and receives every
        ' broadcast.
        If Scopes Is Nothing OrElse Scopes.Length = 0 Then
            Scopes = {""}
        End If
        SyncLock _Listeners
            Dim lRef As New WeakReference(Of IMessageListener)(Listener)
            For Each lScope As String In Scopes
                Dim lScopedList As List(Of WeakReference(Of IMessageListener)) = Nothing
                If _Listeners.TryGetValue(lScope, lScopedList) = False Then
                    lScopedList = New List(Of WeakReference(Of IMessageListener))
                    _Listeners.Add(lScope, lScopedList)
                End If
                ' One WeakReference is shared by all scopes of this call. Nothing checks for
                ' duplicates, so calling Listen twice with the same scope delivers each message
                ' twice.
                lScopedList.Add(lRef)
            Next
        End SyncLock
        _CleanupSoon.CallDelayed()
    End Sub

    Public Shared Sub Broadcast(ByVal Scope As MessageScope, ByVal Message As String)
        Broadcast(Scope, New Args.MessageArgs(Message))
    End Sub

    <Obsolete("Please use the override containing a MessageScope.")>
    Public Shared Sub Broadcast(ByVal Scope As String, ByVal Message As String)
        Broadcast(Scope, New Args.MessageArgs(Message))
    End Sub

    Public Shared Sub Broadcast(ByVal Scope As MessageScope, ByVal Message As Args.MessageArgs)
        ' The scope's ToString text is the dictionary key, so listeners must register with that
        ' same text.
        Broadcast(Scope.ToString, Message)
    End Sub

    <Obsolete("Please use the override containing a MessageScope.")>
    Public Shared Sub Broadcast(ByVal Scope As String, ByVal Message As Args.MessageArgs)

        If Scope = "" Then Throw New ArgumentException("Scope cannot be empty when broadcasting.", NameOf(Scope))

        If Message Is Nothing Then Message = New Args.MessageArgs
        Message.Scope = Scope

        ' A listener registered under both Scope and the empty key is called in both passes and
        ' gets the message twice.
        BroadcastWork(Scope, Message)
        If Scope <> "" Then
            BroadcastWork("", Message)
        End If

        ' The async pass for the empty key starts only after the scoped async pass has finished.
        MessageAsync.BroadcastWorkAsync(Scope, Message).ContinueWith(
            Sub(P)
                If Scope <> "" Then
                    MessageAsync.BroadcastWorkAsync("", Message)
                End If
            End Sub
            )

    End Sub

    Friend Shared Sub BroadcastWork(ByVal Scope As String, ByVal Message As Args.MessageArgs)

        Dim lTargets As New List(Of IMessageListener)

        SyncLock _Listeners
            Dim lCleanUp As New Queue(Of WeakReference(Of IMessageListener))
            Dim lScopedList As List(Of WeakReference(Of IMessageListener)) = Nothing
            ' An unknown scope has no listeners. Exit Sub leaves the SyncLock block and releases
            ' the lock.
            If _Listeners.TryGetValue(Scope, lScopedList) = False Then Exit Sub
            For Each lRef As WeakReference(Of IMessageListener) In lScopedList
                Dim lTarget As IMessageListener = Nothing
                If lRef.TryGetTarget(lTarget) = True Then
                    lTargets.Add(lTarget)
                Else
                    lCleanUp.Enqueue(lRef)
                End If
            Next

            ' Dead references are collected first and removed afterwards, because a List cannot
            ' change while For Each walks it.
            Do Until Not lCleanUp.Any
                lScopedList.Remove(lCleanUp.Dequeue)
            Loop

            If Scope <> "" AndAlso lScopedList.Count = 0 Then
                _Listeners.Remove(Scope)
            End If
        End SyncLock

        ' Listeners are called from a snapshot after the lock is released, so no listener code
        ' runs while the lock is held. Each failure is logged, and the remaining listeners still
        ' receive the message.
        For Each lTarget As IMessageListener In lTargets
            Try
                lTarget.ReceivedMessage(Message)
            Catch ex As Exception
                _Logger.Warning(ex, "IMessageListener could not process '{Scope}' message.", Message.Scope)
            End Try
        Next

        _CleanupSoon.CallDelayed()

    End Sub

    Private Shared Sub Cleanup()
        Try
            SyncLock _Listeners
                Dim lEmpties As New Queue(Of String)
                For Each lGroup As KeyValuePair(Of String, List(Of WeakReference(Of IMessageListener))) In _Listeners
                    Dim lScope As String = lGroup.Key
                    With lGroup.Value
                        Dim lCleanUp As New Queue(Of WeakReference(Of IMessageListener))
                        For Each lRef As WeakReference(Of IMessageListener) In lGroup.Value
                            Dim lTarget As IMessageListener = Nothing
                            If lRef.TryGetTarget(lTarget) = False Then
                                lCleanUp.Enqueue(lRef)
                            End If
                        Next

                        Do Until lCleanUp.Count = 0
                            lGroup.Value.Remove(lCleanUp.Dequeue)
                        Loop

                        If lScope <> "" AndAlso lGroup.Value.Count = 0 Then lEmpties.Enqueue(lScope)
                    End With
                Next

                ' Empty scopes are removed only after enumeration ends, since the Dictionary
                ' cannot change while being enumerated.
                Do Until lEmpties.Count = 0
                    _Listeners.Remove(lEmpties.Dequeue)
                Loop
            End SyncLock

        Catch ex As Exception
            'nop -- avoid calling Log.Warning here, otherwise causing a recursive loop.
        End Try
    End Sub

End Class
End Namespace
