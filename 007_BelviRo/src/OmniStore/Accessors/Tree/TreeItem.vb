' Wraps one stored object together with its store, so callers can read the object and ask the
' store for its parent.
Namespace OmniStore.Accessors.Tree

  Public Class TreeItem(Of T As {Class, IStorable})
    Inherits TreeItemBase

    Public Sub New(TheStore As Store, TheItem As T)
      MyBase.New(TheStore)
      ValueValue = TheItem
    End Sub

    Public Overridable ReadOnly Property ParentItem As IStorable
      Get
        If Value IsNot Nothing Then
          ' The in-store check and GetParent run under one lock, so the item cannot leave the
          ' store between them. The result is Nothing when Value is Nothing or the item is no
          ' longer stored.
          Return Store.UsingLock(Of IStorable)(Function()
                                                 If Store.IsInStore(Value) Then
                                                   Return Store.GetParent(Value)
                                                 Else
                                                   Return Nothing
                                                 End If
                                               End Function)
        Else
          Return Nothing
        End If
      End Get
    End Property

    Public ReadOnly Property Value As T
      Get
        Return ValueValue
      End Get
    End Property
    Private ValueValue As T

  End Class

End Namespace
