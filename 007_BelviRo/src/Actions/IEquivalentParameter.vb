Namespace Actions

    ''' <summary>
    ''' A parameter of a <see cref="RepeatableAction(Of T)"/> that knows when a later parameter means the same call,
    ''' so that coalescing runs the action once for both.
    ''' </summary>
    Public Interface IEquivalentParameter(Of T)

        ''' <summary>True when Other asks for the same work as this parameter.</summary>
        Function EquivalentParameter(Other As T) As Boolean

    End Interface

End Namespace
