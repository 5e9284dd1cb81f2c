Namespace OmniStore

    ''' <summary>An item that a <see cref="Store"/> holds. The store keeps clones of it and listens to its Changed event.</summary>
    Public Interface IStorable
        Inherits ICloneable

        ''' <summary>Raised by the item when its data has changed, so the store can send its change messages.</summary>
        Event Changed(TheStoreItem As IStorable)

    End Interface

    ''' <summary>A storable whose persistent children find it again after a reload by its persistent key.</summary>
    Public Interface IPersistentStorableParent
        Inherits IStorable

        ''' <summary>A key that stays the same across restarts of the process.</summary>
        Function GetPersistentKey() As String

    End Interface

    ''' <summary>A persistent storable that sees the store once it is loaded, before anyone else.</summary>
    Public Interface IUpgradableStorable

        ''' <summary>Called by <see cref="Store.Create"/> for each loaded node.</summary>
        Sub Upgrade(TheStore As Store)

    End Interface

    ''' <summary>Persistent backing of a store: it loads the persistent nodes and saves or deletes them one by one.</summary>
    Public Interface INodeStore

        ''' <summary>True when items of the type can be saved by this node store.</summary>
        Function CanSave(ItemType As Type) As Boolean

        ''' <summary>The nodes saved before, for the store to load.</summary>
        Function LoadNodes(Store As Store) As IEnumerable(Of PersistentNode)

        ''' <summary>Saves (or overwrites) the node with the id; False when it could not be saved.</summary>
        Function TrySaveNode(Id As Guid, Node As PersistentNode) As Boolean

        ''' <summary>Deletes the node with the id; False when there was none or it could not be deleted.</summary>
        Function TryDeleteNode(Id As Guid) As Boolean

    End Interface

End Namespace
