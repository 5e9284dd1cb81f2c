Namespace WeakEvents
    ''' <summary>
    ''' An event handler that holds its listener weakly, so a subscription does not keep the listener
    ''' alive. Register hooks CallEvent to the source's event; when an event arrives after the listener
    ''' was collected, the handler unhooks itself.
    ''' </summary>
    Public NotInheritable Class WeakEventHandler(Of TArgs)
        Private ReadOnly _listener As WeakReference
        Private ReadOnly _callback As Action(Of Object, Object, TArgs)
        Private _unregister As Action

        Private Sub New(listener As Object, callback As Action(Of Object, Object, TArgs))
            _listener = New WeakReference(listener)
            _callback = callback
        End Sub

        ''' <summary>
        ''' registerEvent and unregisterEvent add and remove the handler's CallEvent to and from the sender's
        ''' event; callback receives the listener, the sender and the event data.
        ''' </summary>
        Public Shared Function Register(Of TSender As Class, TListener As Class)(
                sender As TSender,
                registerEvent As Action(Of TSender, EventHandler(Of TArgs), WeakEventHandler(Of TArgs)),
                unregisterEvent As Action(Of TSender, EventHandler(Of TArgs), WeakEventHandler(Of TArgs)),
                listener As TListener,
                callback As Action(Of TListener, Object, TArgs)) As WeakEventHandler(Of TArgs)
            Dim handler As New WeakEventHandler(Of TArgs)(listener, Sub(l, s, e) callback(DirectCast(l, TListener), s, e))
            Dim eh As EventHandler(Of TArgs) = AddressOf handler.CallEvent
            handler._unregister = Sub() unregisterEvent(sender, eh, handler)
            registerEvent(sender, eh, handler)
            Return handler
        End Function

        ''' <summary>
        ''' Passes the event to the listener while it lives; afterwards unhooks from the sender.
        ''' </summary>
        Public Sub CallEvent(sender As Object, e As TArgs)
            Dim listener = _listener.Target
            If listener IsNot Nothing Then
                _callback(listener, sender, e)
            Else
                Unregister()
            End If
        End Sub

        ''' <summary>
        ''' Unhooks from the sender's event; later calls do nothing.
        ''' </summary>
        Public Sub Unregister()
            Dim u = Threading.Interlocked.Exchange(_unregister, Nothing)
            If u IsNot Nothing Then u()
        End Sub
    End Class
End Namespace
