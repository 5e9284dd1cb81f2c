' Raises delegate events on a SynchronizationContext so the handlers run on that context's thread,
' or on the calling thread when there is no context. The instance methods forward to the shared
' overloads, using the context captured when the instance was built. Each shared overload packs
' the delegate and its arguments into a two-element state array and passes a callback to Send,
' which blocks, or to Post, which returns at once. The callback unpacks the array and calls
' DynamicInvoke. The AsArray variants pass the whole parameter array as one argument.
Namespace Marshal
Public Class EventMarshaler

    Private Delegate Sub InvokedEventType(ByVal TheEvent As System.MulticastDelegate, ByVal Params() As Object)

    ''' <summary>
    ''' Captured on the constructing thread when the instance is created. If that thread has no
    ''' context, this is Nothing, and every raise runs the handlers inline on the caller's thread.
    ''' </summary>
    Private MySynchronizationContext As System.Threading.SynchronizationContext = System.Threading.SynchronizationContext.Current

    Public Sub Raise(ByVal TheEvent As System.MulticastDelegate, ByVal ParamArray Params() As Object)
        Raise(MySynchronizationContext, TheEvent, Params)
    End Sub

    Public Sub RaiseAsArray(ByVal TheEvent As System.MulticastDelegate, ByVal Params() As Object)
        RaiseAsArray(MySynchronizationContext, TheEvent, Params)
    End Sub

    Public Sub RaiseBegin(ByVal TheEvent As System.MulticastDelegate, ByVal ParamArray Params() As Object)
        RaiseBegin(MySynchronizationContext, TheEvent, Params)
    End Sub

    Public Sub RaiseAsArrayBegin(ByVal TheEvent As System.MulticastDelegate, ByVal Params() As Object)
        RaiseAsArrayBegin(MySynchronizationContext, TheEvent, Params)
    End Sub

    ''' <summary>
    ''' Send waits until the handlers have run on the context's thread, so their work is done when
    ''' this returns.
    ''' </summary>
    Public Shared Sub Raise(ByVal TheSynchronizationContext As System.Threading.SynchronizationContext, ByVal TheEvent As System.MulticastDelegate, ByVal ParamArray Params() As Object)

        If TheSynchronizationContext Is Nothing = False Then

            Try
                TheSynchronizationContext.Send(AddressOf InvokedEventCallback, New Object() {TheEvent, Params})
            Catch ex As System.ObjectDisposedException
                'shutting down -- ignore
            End Try

        Else
            InvokedEvent(TheEvent, Params)
        End If

    End Sub

    Public Shared Sub RaiseAsArray(ByVal TheSynchronizationContext As System.Threading.SynchronizationContext, ByVal TheEvent As System.MulticastDelegate, ByVal Params() As Object)

        If TheSynchronizationContext Is Nothing = False Then

            Try
                TheSynchronizationContext.Send(AddressOf InvokedEventAsArrayCallback, New Object() {TheEvent, Params})
            Catch ex As System.ObjectDisposedException
                'shutting down -- ignore
            End Try

        Else
            InvokedEventAsArray(TheEvent, Params)
        End If

    End Sub

    ''' <summary>
    ''' Post only queues the callback. Without a context, though, the handlers still run
    ''' synchronously before this returns.
    ''' </summary>
    Public Shared Sub RaiseBegin(ByVal TheSynchronizationContext As System.Threading.SynchronizationContext, ByVal TheEvent As System.MulticastDelegate, ByVal ParamArray Params() As Object)

        If TheSynchronizationContext Is Nothing = False Then

            Try
                TheSynchronizationContext.Post(AddressOf InvokedEventCallback, New Object() {TheEvent, Params})
            Catch ex As System.ObjectDisposedException
                'shutting down -- ignore
            End Try

        Else
            InvokedEvent(TheEvent, Params)
        End If

    End Sub

    Public Shared Sub RaiseAsArrayBegin(ByVal TheSynchronizationContext As System.Threading.SynchronizationContext, ByVal TheEvent As System.MulticastDelegate, ByVal Params() As Object)

        If TheSynchronizationContext Is Nothing = False Then

            Try
                TheSynchronizationContext.Post(AddressOf InvokedEventAsArrayCallback, New Object() {TheEvent, Params})
            Catch ex As System.ObjectDisposedException
                'shutting down -- ignore
            End Try

        Else
            InvokedEventAsArray(TheEvent, Params)
        End If

    End Sub

    ''' <summary>
    ''' Index 0 holds the delegate and index 1 the argument array, in the order the Raise methods
    ''' build the state.
    ''' </summary>
    Private Shared Sub InvokedEventCallback(ByVal State As Object)
        With DirectCast(State, Object())
            InvokedEvent(DirectCast(.GetValue(0), System.MulticastDelegate), DirectCast(.GetValue(1), Object()))
        End With
    End Sub

    Private Shared Sub InvokedEvent(ByVal TheEvent As System.MulticastDelegate, ByVal Params() As Object)
        ' A Nothing delegate means no handler is attached, so nothing is called.
        If TheEvent Is Nothing = False Then TheEvent.DynamicInvoke(Params)
    End Sub

    Private Shared Sub InvokedEventAsArrayCallback(ByVal State As Object)
        With DirectCast(State, Object())
            InvokedEventAsArray(DirectCast(.GetValue(0), System.MulticastDelegate), DirectCast(.GetValue(1), Object()))
        End With
    End Sub

    Private Shared Sub InvokedEventAsArray(ByVal TheEvent As System.MulticastDelegate, ByVal Params() As Object)
        ' Wrapping passes a single argument. For Params {1, 2}, the handler receives the array {1,
        ' 2} as one Object() parameter, whereas InvokedEvent would pass 1 and 2 as two parameters.
        If TheEvent Is Nothing = False Then TheEvent.DynamicInvoke(New Object() {Params})
    End Sub

End Class
End Namespace
