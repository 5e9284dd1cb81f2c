' Common base for tree nodes. It keeps the store, the persistence flag and an optional parent, and
' routes every add, remove, exchange and lookup through them, so derived nodes honour the parent
' and persistence choice. Derived classes supply CreateTreeItem to wrap the results.
Namespace OmniStore.Accessors.Tree

  Public MustInherit Class TreeNodeBase(Of T As {Class, IStorable})

    Protected ReadOnly ParentItem As IStorable
    Protected ReadOnly WhenNoParentGetAll As Boolean

    Protected Sub New(TheStore As Store, IsPersistent As Boolean, Optional TheParent As IStorable = Nothing, Optional WhenNoParentGetAll As Boolean = False)
      StoreValue = TheStore
      IsPersistentValue = IsPersistent
      ParentItem = TheParent
      Me.WhenNoParentGetAll = WhenNoParentGetAll
      ' Checking here means the DirectCast to IPersistentStorableParent in AddItemToStore cannot
      ' fail later for a persistent node.
      If IsPersistent AndAlso TheParent IsNot Nothing AndAlso Not TypeOf TheParent Is IPersistentStorableParent Then
        Throw New InvalidOperationException("Parent of persistent storable must implement IPersistentStorableParent.")
      End If
    End Sub

    ''' <summary>
    ''' Lets each derived node choose its wrapper type. ItemTreeNodeSimple and ItemsTreeNodeSimple
    ''' return a plain TreeItem(Of T).
    ''' </summary>
    Protected MustOverride Function CreateTreeItem(TheStoreItem As T) As TreeItem(Of T)

    Public ReadOnly Property IsPersistent As Boolean
      Get
        Return IsPersistentValue
      End Get
    End Property
    Private IsPersistentValue As Boolean

    Public ReadOnly Property Store As Store
      Get
        Return StoreValue
      End Get
    End Property
    Private StoreValue As Store

    ''' <summary>
    ''' Covers four cases: persistent or not, with a parent or at the root. Persistent adds always
    ''' pass Nothing as the third argument.
    ''' </summary>
    Protected Overridable Sub AddItemToStore(TheItem As T)
      If IsPersistent Then
        If ParentItem Is Nothing Then
          Store.AddPersistent(TheItem, Nothing, Nothing)
        Else
          Store.AddPersistent(TheItem, DirectCast(ParentItem, IPersistentStorableParent), Nothing)
        End If
      Else
        If ParentItem Is Nothing Then
          Store.Add(TheItem)
        Else
          Store.Add(TheItem, ParentItem)
        End If
      End If
    End Sub

    Protected Overridable Function RemoveItemFromStore(TheItem As T) As Boolean
      ' Returns True only when Store.Remove reports success.
      If Store.Remove(TheItem, True, False) Then
        Return True
      Else
        Return False
      End If
    End Function

    Protected Overridable Sub ExchangeItemInStore(TheStoreItem As T, TheNewItem As T)
      Store.Exchange(TheStoreItem, TheNewItem, False)
    End Sub

    Protected Overridable Function GetStoreObjects() As IList(Of T)
      ' Without a parent, WhenNoParentGetAll is forwarded as the argument to GetObjects(Of T).
      If ParentItem Is Nothing Then
        Return Store.GetObjects(Of T)(WhenNoParentGetAll)
      Else
        Return Store.UsingLock(Of IList(Of T))(Function()
                                                  If Store.IsInStore(ParentItem) Then
                                                    Return Store.GetObjects(Of T)(ParentItem)
                                                  Else
                                                    ' A parent that has left the store yields an empty
                                                    ' read-only list instead of Nothing, so callers can
                                                    ' use Count and For Each without a null check.
                                                    Return New List(Of T)(0).AsReadOnly()
                                                  End If
                                                End Function)
      End If
    End Function

  End Class

End Namespace
