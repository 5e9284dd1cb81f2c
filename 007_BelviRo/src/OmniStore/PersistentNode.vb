Namespace OmniStore
Public Class PersistentNode

    ''' <summary>
    ''' The OmniStore metadata about an item
    ''' </summary>
    ''' <remarks>Store will ignore this in most cases. It's exists for long running node stores to be able to persist this metadata.
    '''     It's written on first insert into the store and then updated when the version changes. It's just a convinience option.
    '''                 Node stores can opt to just write all nodes in their native format without a PersistentNode wrapper.
    ''' </remarks>
    Public Property Node As StoreNode

    ''' <summary>
    ''' The actual thing we want OmniStore to persist
    ''' </summary>
    Public Property Item As IStorable

End Class
End Namespace
