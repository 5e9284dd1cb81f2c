Imports Serilog

Namespace Disposable

    ''' <summary>
    ''' Runs an action once when disposed: the end of a Using block that undoes what its start did.
    ''' </summary>
    Public NotInheritable Class DisposableContext
        Implements IDisposable

        ''' <summary>A context that does nothing when disposed.</summary>
        Public Shared ReadOnly Property Empty As New DisposableContext(Nothing)

        Private _OnDispose As Action
        Private ReadOnly _ThrowOnFirstException As Boolean
        Private ReadOnly _Synchronous As Boolean

        ''' <param name="OnDispose">The action run by the first Dispose.</param>
        ''' <param name="throwOnFirstException">True: an exception of the action reaches the caller of Dispose; False: it is logged.</param>
        ''' <param name="synchronous">True: a second Dispose waits until the action of the first has ended.</param>
        Public Sub New(OnDispose As Action, Optional throwOnFirstException As Boolean = False, Optional synchronous As Boolean = False)
            _OnDispose = OnDispose
            _ThrowOnFirstException = throwOnFirstException
            _Synchronous = synchronous
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _Synchronous Then
                SyncLock Me
                    RunOnce()
                End SyncLock
            Else
                RunOnce()
            End If
        End Sub

        Private Sub RunOnce()
            Dim TheAction = Interlocked.Exchange(_OnDispose, Nothing)
            If TheAction Is Nothing Then
                Return
            End If

            Try
                TheAction.Invoke()
            Catch ex As Exception When Not _ThrowOnFirstException
                Log.Warning(ex, "Disposing a context failed")
            End Try
        End Sub

    End Class

End Namespace
