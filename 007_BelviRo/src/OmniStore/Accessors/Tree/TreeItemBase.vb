' Holds the store that every tree item works against. It is set once in the constructor and only
' read afterwards.
Namespace OmniStore.Accessors.Tree

  Public MustInherit Class TreeItemBase

    Protected Sub New(TheStore As Store)
      StoreValue = TheStore
    End Sub

    Public ReadOnly Property Store As Store
      Get
        Return StoreValue
      End Get
    End Property
    Private StoreValue As Store

  End Class

End Namespace
