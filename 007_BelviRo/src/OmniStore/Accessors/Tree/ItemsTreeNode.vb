Namespace OmniStore.Accessors.Tree

  ''' <summary>
  ''' Accessor for the list of T items under an optional parent, where each item is returned wrapped
  ''' in a TreeItemT.
  ''' </summary>
  Public MustInherit Class ItemsTreeNode(Of T As {Class, IStorable}, TreeItemT As TreeItem(Of T))
    Inherits TreeNodeBase(Of T)

    Protected Sub New(TheStore As Store, IsPersistent As Boolean, Optional TheParent As IStorable = Nothing, Optional WhenNoParentGetAll As Boolean = False)
      MyBase.New(TheStore, IsPersistent, TheParent, WhenNoParentGetAll)
    End Sub

    ''' <summary>
    ''' Each read builds new wrappers in a new list, so editing the returned list does not change
    ''' the store.
    ''' </summary>
    Public ReadOnly Property Items As IList(Of TreeItemT)
      Get

        'Get all the items under the specified parent.
        Dim StoreItems As IList(Of T) = GetStoreObjects()

        'Convert the list to tree items.
        Dim Return_Items As New List(Of TreeItemT)(StoreItems.Count)
        For Each StoreItem As T In StoreItems
          Return_Items.Add(CreateTreeItem(StoreItem))
        Next

        Return Return_Items
      End Get
    End Property
    Public Function GetItem(TheItem As IStorable) As TreeItemT

      'Get all the items under the specified parent.
      Dim StoreItems As IList(Of T) = GetStoreObjects()

      'Search the list for the specified item.
      For Each StoreItem As T In StoreItems
        ' Items are matched by reference, not by equality.
        If StoreItem Is TheItem Then Return CreateTreeItem(StoreItem)
      Next

      'Not found.
      Return Nothing
    End Function

    Public Function Find(ThePredicate As Predicate(Of T)) As TreeItemT

      'Get all the items under the specified parent.
      Dim StoreItems As IList(Of T) = GetStoreObjects()

      'Search the list for the specified item.
      For Each StoreItem As T In StoreItems
        ' Only the first match, in the order the store returns items, is returned.
        If ThePredicate(StoreItem) Then Return CreateTreeItem(StoreItem)
      Next

      'Not found.
      Return Nothing
    End Function

    Public Overridable Sub Add(TheItem As T)
      AddItemToStore(TheItem)
    End Sub

    Public Function Remove(TheItem As T) As Boolean
      Return RemoveItemFromStore(TheItem)
    End Function

    Public Function Remove(TheTreeItem As TreeItem(Of T)) As Boolean
      ' TheTreeItem must not be Nothing, because its Value is read directly.
      Return RemoveItemFromStore(TheTreeItem.Value)
    End Function

    ''' <summary>
    ''' Removes all items from the parent.
    ''' </summary>
    Public Sub Clear()

      'Get all the items under the specified parent.
      Store.UsingLock(Sub()

                        ' Items is a snapshot list, so removing store items during the loop does
                        ' not disturb the enumeration. The whole read and removal run inside one
                        ' UsingLock call.
                        For Each StoreItem As TreeItemT In Items
                          RemoveItemFromStore(StoreItem.Value)
                        Next

                      End Sub)

    End Sub

  End Class

  Public MustInherit Class ItemsTreeNodeSimple(Of T As {Class, IStorable})
    Inherits ItemsTreeNode(Of T, TreeItem(Of T))

    Public Sub New(TheStore As Store, IsPersistent As Boolean, Optional TheParent As IStorable = Nothing, Optional WhenNoParentGetAll As Boolean = False)
      MyBase.New(TheStore, IsPersistent, TheParent, WhenNoParentGetAll)
    End Sub

    Protected Overrides Function CreateTreeItem(TheStoreItem As T) As TreeItem(Of T)
      Return New TreeItem(Of T)(Store, TheStoreItem)
    End Function

  End Class

End Namespace
