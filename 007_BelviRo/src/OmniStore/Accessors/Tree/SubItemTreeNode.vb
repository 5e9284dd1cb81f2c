' Pairs a list node or a single-item node with a typed parent tree item, so a child node can reach
' the tree item it hangs under. The store parent used for lookups, TheParentItem, is kept
' separately and passed down to TreeNodeBase. Nothing here ties the two parents to each other.
Namespace OmniStore.Accessors.Tree

  Public MustInherit Class SubItemsTreeNode(
    Of T As {Class, IStorable},
      ParentT As {Class, IStorable},
      TreeItemT As TreeItem(Of T),
      TreeItemParentT As TreeItem(Of ParentT))
    Inherits ItemsTreeNode(Of T, TreeItemT)

    Protected Sub New(TheStore As Store,
                      IsPersistent As Boolean,
                      TheParentNode As TreeItemParentT,
                      Optional TheParentItem As IStorable = Nothing,
                      Optional WhenNoParentGetAll As Boolean = False)

      ' TheParentItem may be Nothing. Lookups then run at the store root and follow
      ' WhenNoParentGetAll.
      MyBase.New(TheStore,
                 IsPersistent,
                 TheParentItem,
                 WhenNoParentGetAll)

      ' Kept only for the Parent property and never used in store queries.
      ParentValue = TheParentNode
    End Sub

    Public ReadOnly Property Parent As TreeItemParentT
      Get
        Return ParentValue
      End Get
    End Property
    Private ParentValue As TreeItemParentT

  End Class

  Public MustInherit Class SubItemTreeNode(
    Of T As {Class, IStorable},
      ParentT As {Class, IStorable},
      TreeItemT As TreeItem(Of T),
      TreeItemParentT As TreeItem(Of ParentT))
    Inherits ItemTreeNode(Of T, TreeItemT)

    Protected Sub New(TheStore As Store,
                      IsPersistent As Boolean,
                      TheParentNode As TreeItemParentT,
                      Optional TheParentItem As IStorable = Nothing)

      ' Only the store parent goes to the base. WhenNoParentGetAll is not offered here because
      ' ItemTreeNode always passes False.
      MyBase.New(TheStore,
                 IsPersistent,
                 TheParentItem)

      ParentValue = TheParentNode

    End Sub

    Public ReadOnly Property Parent As TreeItemParentT
      Get
        Return ParentValue
      End Get
    End Property
    Private ParentValue As TreeItemParentT

  End Class

End Namespace
