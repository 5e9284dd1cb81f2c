' A dispatcher queue that does nothing: it reports that no marshalling is needed and throws
' NotSupportedException on any Enqueue call. The shared Instance is one reusable copy.
Namespace DataInfo.DispatcherQueue

Public Class DispatcherQueueNop
    Implements IDispatcherQueue

    Public Shared ReadOnly Instance As IDispatcherQueue = New DispatcherQueueNop()

    Public Sub Enqueue(TheTaskTag As String, TheAction As [Delegate], ParamArray TheArguments() As Object) Implements IDispatcherQueue.Enqueue
        Throw New NotSupportedException("DispatcherQueueNop does not support Enqueue operations.")
    End Sub

    Public Function NeedsMarshalling() As Boolean Implements IDispatcherQueue.NeedsMarshalling
        Return False
    End Function

End Class

End Namespace
