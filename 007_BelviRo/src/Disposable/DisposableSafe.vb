Namespace Disposable

    ''' <summary>
    ''' Runs its owner's DisposeManaged and DisposeNative once, however often and from whichever thread Dispose is called.
    ''' </summary>
    Public NotInheritable Class DisposableSafe
        Implements IDisposable

        Private ReadOnly _Owner As IDisposableSafe
        Private _IsDisposed As Boolean

        ''' <summary>The object that Dispose locks on; owners lock on it to keep their work and disposal apart.</summary>
        Public ReadOnly Property Lock As Object

        ''' <summary>True once Dispose has been called.</summary>
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _IsDisposed
            End Get
        End Property

        Public Sub New(Owner As IDisposableSafe, Optional Lock As Object = Nothing)
            _Owner = Owner
            Me.Lock = If(Lock, New Object)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock Lock
                If _IsDisposed Then
                    Return
                End If
                _IsDisposed = True
            End SyncLock

            Try
                _Owner.DisposeManaged()
            Finally
                _Owner.DisposeNative()
            End Try
            GC.SuppressFinalize(_Owner)
        End Sub

    End Class

End Namespace
