Namespace Disposable

    ''' <summary>
    ''' An object whose managed and native resources are released once, through a <see cref="DisposableSafe"/>.
    ''' </summary>
    Public Interface IDisposableSafe
        Inherits IDisposable

        ''' <summary>Releases the managed resources; called once, before <see cref="DisposeNative"/>.</summary>
        Sub DisposeManaged()

        ''' <summary>Releases the native resources; called once.</summary>
        Sub DisposeNative()

    End Interface

End Namespace
