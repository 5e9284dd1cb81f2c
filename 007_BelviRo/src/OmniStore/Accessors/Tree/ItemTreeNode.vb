' Holds at most one item of type T, either under a given store parent or at the store root, and
' hands it out wrapped in a tree item. Reads and writes go through the TreeNodeBase helpers
' (GetStoreObjects, AddItemToStore, RemoveItemFromStore, ExchangeItemInStore). The concrete
' wrapper comes from CreateTreeItem, which ItemTreeNodeSimple supplies as a plain TreeItem.
' SetItem runs under Store.UsingLock, so its read and its updates act on the same list.
Namespace OmniStore.Accessors.Tree

  Public MustInherit Class ItemTreeNode(Of T As {Class, IStorable}, TreeItemT As TreeItem(Of T))
    Inherits TreeNodeBase(Of T)

    Protected Sub New(TheStore As Store, IsPersistent As Boolean, Optional TheParent As IStorable = Nothing)
      ' WhenNoParentGetAll is fixed at False, so the parentless lookup in SetItem (through
      ' GetStoreObjects) uses the same False argument that the Item getter passes to
      ' GetFirstObject.
      MyBase.New(TheStore, IsPersistent, TheParent, False)
    End Sub

    Public ReadOnly Property Item As TreeItemT
      Get
        Dim StoreItem As T = Nothing

        'Retrieve the item.
        If ParentItem Is Nothing Then
          StoreItem = Store.GetFirstObject(Of T)(False)
        Else
          ' The in-store check and the lookup share one lock, so the parent cannot be removed
          ' between them. If the parent is gone, StoreItem stays Nothing and the property returns
          ' Nothing.
          Store.UsingLock(Sub()
                            If Store.IsInStore(ParentItem) Then
                              StoreItem = Store.GetFirstObject(Of T)(ParentItem)
                            End If
                          End Sub)
        End If

        'Package it up.
        If StoreItem IsNot Nothing Then
          ' A new wrapper is created on every read of Item, so two reads do not return the same
          ' wrapper instance.
          Return CreateTreeItem(StoreItem)
        Else
          Return Nothing
        End If

      End Get
    End Property

    Public Overridable Sub SetItem(TheItem As T)
      Store.UsingLock(Sub()

                        'Get the first item under the specified parent.
                        Dim StoreItems As IList(Of T) = GetStoreObjects()
                        Dim StoreItem As T = Nothing
                        ' The first stored item is the one that is kept. For example, with stored
                        ' A, B, C and new X, B and C are removed and A is exchanged for X.
                        If StoreItems.Count > 0 Then StoreItem = StoreItems(0)

                        'Remove all items.
                        If TheItem Is Nothing Then
                          If StoreItems.Count > 0 Then
                            For Each RemovedItem As T In StoreItems
                              RemoveItemFromStore(RemovedItem)
                            Next
                          End If

                          'Replace the existing item with this item or add the item if empty.
                        ElseIf TheItem IsNot StoreItem Then
                          If StoreItems.Count > 0 Then
                            For Each RemovedItem As T In StoreItems.Skip(1)
                              RemoveItemFromStore(RemovedItem)
                            Next
                            ExchangeItemInStore(StoreItem, TheItem)
                          Else
                            ' With nothing stored, the item is added under ParentItem, and
                            ' AddItemToStore chooses the persistent or plain path from
                            ' IsPersistent.
                            AddItemToStore(TheItem)
                          End If
                        End If

                      End Sub)
    End Sub

  End Class

  ''' <summary>
  ''' Concrete single-item node whose tree items are plain TreeItem(Of T) wrappers.
  ''' </summary>
  Public MustInherit Class ItemTreeNodeSimple(Of T As {Class, IStorable})
    Inherits ItemTreeNode(Of T, TreeItem(Of T))

    Public Sub New(TheStore As Store, IsPersistent As Boolean, Optional TheParent As IStorable = Nothing)
      MyBase.New(TheStore, IsPersistent, TheParent)
    End Sub

    Protected Overrides Function CreateTreeItem(TheStoreItem As T) As TreeItem(Of T)
      Return New TreeItem(Of T)(Store, TheStoreItem)
    End Function

  End Class

End Namespace
