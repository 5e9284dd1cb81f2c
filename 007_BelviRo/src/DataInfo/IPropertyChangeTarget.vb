Namespace DataInfo

    ''' <summary>An object that raises PropertyChanged for the properties a value provider tells it about.</summary>
    Public Interface IPropertyChangeTarget

        Sub RaiseChanged(TheProperties As String())

    End Interface

    ''' <summary>
    ''' A secondary source of a property's value (a cache, another item). It raises ValueChanged when its
    ''' value changes, so the properties registered with it are raised again.
    ''' </summary>
    Public Interface IValueProvider

        Event ValueChanged(Sender As IValueProvider)

        ReadOnly Property HasValue As Boolean
        ReadOnly Property Value As Object

        ''' <summary>Called once the provider is registered for PropertyName (and its dependents) on Target.</summary>
        Sub Registered(Target As IPropertyChangeTarget, PropertyName As String, DependentPropertyNames As String())

    End Interface

End Namespace
