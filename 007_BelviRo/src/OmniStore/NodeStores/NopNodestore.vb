Namespace OmniStore.NodeStores
''' <summary>
''' Every member does nothing. CanSave rejects any type, LoadNodes returns an empty sequence, and
''' save and delete always report failure without touching storage.
''' </summary>
Friend Class NopNodeStore
    Implements INodeStore

    Public Function CanSave(ItemType As Type) As Boolean Implements INodeStore.CanSave
        Return False
    End Function

    Public Function LoadNodes(Store As Store) As IEnumerable(Of PersistentNode) Implements INodeStore.LoadNodes
        Return Array.Empty(Of PersistentNode)()
    End Function

    Public Function TrySaveNode(Id As Guid, Node As PersistentNode) As Boolean Implements INodeStore.TrySaveNode
        Return False
    End Function

    Public Function TryDeleteNode(Id As Guid) As Boolean Implements INodeStore.TryDeleteNode
        Return False
    End Function

End Class
End Namespace
