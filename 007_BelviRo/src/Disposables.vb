''' <summary>
''' Keeps weak references to registered objects, so registration alone does not keep them alive, and
''' prunes collected ones on every Register. DisposeAll runs once: under the lock it prunes, copies
''' the list and sets the disposed flag so later Register calls are ignored. It then disposes each
''' still-living target outside the lock, logging any exception and carrying on with the rest.
''' </summary>
Public Module Disposables
    Private ReadOnly _Trace As Serilog.ILogger = Serilog.Log.Logger.ForContext(GetType(Disposables))
    Private _Disposables As New List(Of WeakReference)
    Private _Lock As New Object
    Private _Disposed As Boolean

    Public Sub Register(ByVal Disposable As IDisposable)
        SyncLock _Lock
            If _Disposed Then
                Return
            End If
            _Disposables.Add(New WeakReference(Disposable))
            Cleanup()
        End SyncLock
    End Sub

    Public Sub DisposeAll()
        Dim CopyOfDisposables As IEnumerable(Of WeakReference)
        SyncLock _Lock
            If _Disposed Then
                Return
            End If
            Cleanup()
            CopyOfDisposables = _Disposables.ToArray()
            _Disposed = True
        End SyncLock
        For Each Item In CopyOfDisposables
            Dim TheTarget = TryCast(Item.Target, IDisposable)
            If TheTarget IsNot Nothing Then
                Try
                    TheTarget.Dispose()
                Catch ex As Exception
                    _Trace.Warning(ex, "Error disposing of type '{type}'.", TheTarget.GetType())
                End Try
            End If
        Next
    End Sub

    Private Sub Cleanup()
        For i = _Disposables.Count - 1 To 0 Step -1
            If Not _Disposables(i).IsAlive Then
                _Disposables.RemoveAt(i)
            End If
        Next
    End Sub

End Module
