Namespace DataInfo.DispatcherQueue

''' <summary>
''' Runs actions on the thread that owns the view (the UI thread); resolved through <see cref="Dependencies"/>.
''' </summary>
Public Interface IDispatcherQueue

    ''' <summary>Queues TheAction to run on the owning thread with TheArguments; TheTaskTag names the work.</summary>
    Sub Enqueue(TheTaskTag As String, TheAction As [Delegate], ParamArray TheArguments() As Object)

    ''' <summary>True when the calling thread is not the owning thread, so work must be enqueued.</summary>
    Function NeedsMarshalling() As Boolean

End Interface

End Namespace
