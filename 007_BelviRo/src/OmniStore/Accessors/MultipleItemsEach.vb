' Exposes the stored objects of type T in a Store as one collection property, either all of them
' or only the children of one parent, and relays store messages about T as a Changed event.
' Reading Items queries the store afresh each time. Assigning Items rewrites the store contents
' inside the store lock. With no exchange comparer it removes everything and adds the new set;
' with one, it compares old and new items by key, so items that match are exchanged rather than
' removed and re-added. Both constructors register listeners for add, change, remove and reset
' messages, and each handler raises Changed through an EventMarshaler.
Imports BelviRo.Marshal
Imports BelviRo.Messaging
Imports Serilog

Namespace OmniStore.Accessors
  Public Class MultipleItemsEach(Of T As {Class, IStorable})
    Private Shared ReadOnly _Trace As ILogger = Log.Logger.ForContext(Of MultipleItemsEach(Of T))()

    Private ItemsValue As IEnumerable(Of T)
    Public Property Items As IEnumerable(Of T)
      Get
        ' With no parent, the query goes by type and passes IncludeWithParents through; with a
        ' parent, only that parent's children are returned.
        If Me.Parent Is Nothing Then
          Return Store.GetObjects(Of T)(IncludeWithParents)
        Else
          Return Store.GetObjects(Of T)(Me.Parent)
        End If
      End Get
      Set(value As IEnumerable(Of T))
        ' The whole replacement runs inside Store.UsingLock, so the removals and additions happen
        ' as one locked step.
        Store.UsingLock(
          Sub()
            ' Without a comparer, old and new items cannot be matched, so every current item is
            ' removed and every new item added, even when some are the same.
            If Me.ExchangeEqualityComparer Is Nothing Then
              Dim OldItems As IEnumerable(Of T)
              If Me.Parent Is Nothing Then
                OldItems = Store.GetObjects(Of T)(IncludeWithParents)
              Else
                OldItems = Store.GetObjects(Of T)(Me.Parent)
              End If
              For Each Item In OldItems
                Store.Remove(Item)
              Next
              ' A Nothing value here simply leaves the set empty after the removals.
              If value IsNot Nothing Then
                For Each NewT In value
                  If IsPersistent Then
                    If Me.Parent Is Nothing Then
                      Store.AddPersistent(NewT)
                    Else
                      ' The cast requires Parent to implement IPersistentStorableParent; CType
                      ' throws InvalidCastException at runtime otherwise.
                      Store.AddPersistent(NewT, CType(Me.Parent, IPersistentStorableParent))
                    End If
                  Else
                    If Me.Parent Is Nothing Then
                      Store.Add(NewT)
                    Else
                      Store.Add(NewT, Me.Parent)
                    End If
                  End If
                Next
              End If
            Else
              ' Treating Nothing as an empty array makes the comparison below remove every current
              ' item and add none.
              If value Is Nothing Then value = New T() {}
              ' Items is materialized into an array so the comparisons below work on the set as it
              ' was before any removals or additions.
              Dim CurrentItems As T() = Me.Items.ToArray
              ' For example, with current keys {a, b} and new keys {b, c}, a is removed here, c is
              ' added below, and b is paired for Exchange.
              For Each Item In CurrentItems.Except(value, Me.ExchangeEqualityComparer)
                Store.Remove(Item)
              Next
              ' Items whose key is absent from the current set are added, choosing the persistent
              ' or parented Add overload as in the first branch.
              For Each Item In value.Except(CurrentItems, Me.ExchangeEqualityComparer)
                If IsPersistent Then
                  If Me.Parent Is Nothing Then
                    Store.AddPersistent(Item)
                  Else
                    Store.AddPersistent(Item, CType(Me.Parent, IPersistentStorableParent))
                  End If
                Else
                  If Me.Parent Is Nothing Then
                    Store.Add(Item)
                  Else
                    Store.Add(Item, Me.Parent)
                  End If
                End If
              Next
              ' Join pairs each current item with every new item of equal key, and Exchange puts
              ' the new instance in place of the stored one; a key repeated in value yields one
              ' pair per repeat.
              For Each Pair In CurrentItems.Join(value, Function(StoreItem) StoreItem, Function(NewItem) NewItem, Function(StoreItem, NewItem) New With {.StoreItem = StoreItem, .NewItem = NewItem}, Me.ExchangeEqualityComparer)
                Store.Exchange(Pair.StoreItem, Pair.NewItem)
              Next
            End If
          End Sub)
      End Set
    End Property

    Private StoreValue As Store
    Public ReadOnly Property Store As Store
      Get
        Return Me.StoreValue
      End Get
    End Property

    Private IsPersistentValue As Boolean
    Public ReadOnly Property IsPersistent As Boolean
      Get
        Return Me.IsPersistentValue
      End Get
    End Property

    Private IncludeWithParentsValue As Boolean
    Public ReadOnly Property IncludeWithParents As Boolean
      Get
        Return Me.IncludeWithParentsValue
      End Get
    End Property

    Private ParentValue As IStorable
    Public ReadOnly Property Parent As IStorable
      Get
        Return Me.ParentValue
      End Get
    End Property

    ''' <summary>
    ''' Raised for any add, change or remove of a stored type assignable to T, and for every reset;
    ''' the handlers do not check the parent.
    ''' </summary>
    Public Event Changed(TheSender As MultipleItemsEach(Of T), ea As ChangedEventArgs)
    Private Events As EventMarshaler

    ''' <summary>
    ''' Set only when a key extractor is supplied or T implements IPersistentStorableParent; its
    ''' presence selects the key-matching branch of the Items setter.
    ''' </summary>
    Private ExchangeEqualityComparer As IEqualityComparer(Of T)

    Private _Store_ItemAdded As MessageListener(Of Store, Store.ItemAddedMessageArgs)
    Private _Store_ItemChanged As MessageListener(Of Store, Store.ItemChangedMessageArgs)
    Private _Store_ItemRemoved As MessageListener(Of Store, Store.ItemRemovedMessageArgs)
    Private _Store_StoreReset As MessageListener(Of Store, Store.StoreResetMessageArgs)

    ''' <summary>
    ''' Constructor for the unparented view; ShouldIncludeWithParents is later passed to GetObjects
    ''' whenever Items is read or replaced.
    ''' </summary>
    Public Sub New(TheStore As Store, Optional IsPersistent As Boolean = False, Optional ShouldIncludeWithParents As Boolean = False, Optional ExchangeKeyExtractor As Func(Of T, String) = Nothing)
      Me.StoreValue = TheStore
      Me._Store_ItemAdded = BelviRo.OmniStore.Store.Message_ItemAdded.CreateListener(TheStore, AddressOf StoreValue_ItemAdded, False)
      Me._Store_ItemChanged = BelviRo.OmniStore.Store.Message_ItemChanged.CreateListener(TheStore, AddressOf StoreValue_ItemChanged, False)
      Me._Store_ItemRemoved = BelviRo.OmniStore.Store.Message_ItemRemoved.CreateListener(TheStore, AddressOf StoreValue_ItemRemoved, False)
      Me._Store_StoreReset = BelviRo.OmniStore.Store.Message_StoreReset.CreateListener(TheStore, AddressOf StoreValue_StoreReset, False)
      Me.IsPersistentValue = IsPersistent
      Me.IncludeWithParentsValue = ShouldIncludeWithParents
      Me.Events = New EventMarshaler

      ' When no extractor is given and T is itself a persistent parent, its persistent key becomes
      ' the default key for exchanges.
      If (ExchangeKeyExtractor Is Nothing) AndAlso (GetType(IPersistentStorableParent).IsAssignableFrom(GetType(T))) Then
        ExchangeKeyExtractor = Function(O) CType(O, IPersistentStorableParent).GetPersistentKey
      End If

      If ExchangeKeyExtractor IsNot Nothing Then
        Me.ExchangeEqualityComparer = New StrictKeyEqualityComparer(Of T, String)(ExchangeKeyExtractor)
      End If
    End Sub

    ''' <summary>
    ''' Parented constructor; IncludeWithParents is fixed at False because reads go through the
    ''' parent overload of GetObjects.
    ''' </summary>
    Public Sub New(TheStore As Store, IsPersistent As Boolean, Parent As IStorable, Optional ExchangeKeyExtractor As Func(Of T, String) = Nothing)
      Me.StoreValue = TheStore
      Me._Store_ItemAdded = BelviRo.OmniStore.Store.Message_ItemAdded.CreateListener(TheStore, AddressOf StoreValue_ItemAdded, False)
      Me._Store_ItemChanged = BelviRo.OmniStore.Store.Message_ItemChanged.CreateListener(TheStore, AddressOf StoreValue_ItemChanged, False)
      Me._Store_ItemRemoved = BelviRo.OmniStore.Store.Message_ItemRemoved.CreateListener(TheStore, AddressOf StoreValue_ItemRemoved, False)
      Me._Store_StoreReset = BelviRo.OmniStore.Store.Message_StoreReset.CreateListener(TheStore, AddressOf StoreValue_StoreReset, False)
      Me.IsPersistentValue = IsPersistent
      Me.IncludeWithParentsValue = False
      Me.ParentValue = Parent
      Me.Events = New EventMarshaler

      If (ExchangeKeyExtractor Is Nothing) AndAlso (GetType(IPersistentStorableParent).IsAssignableFrom(GetType(T))) Then
        ExchangeKeyExtractor = Function(O) CType(O, IPersistentStorableParent).GetPersistentKey
      End If

      If ExchangeKeyExtractor IsNot Nothing Then
        Me.ExchangeEqualityComparer = New StrictKeyEqualityComparer(Of T, String)(ExchangeKeyExtractor)
      End If
    End Sub

    Private Sub StoreValue_ItemAdded(e As Store.ItemAddedMessageArgs)
      Try
        ' A stored subtype of T counts as a match, but a base type of T does not.
        If GetType(T).IsAssignableFrom(e.StoredType) Then
          ' The store's ChangeId is carried into ChangedEventArgs for subscribers.
          Me.Events.RaiseBegin(Me.ChangedEvent, New Object() {Me, New ChangedEventArgs With {.ChangeId = e.ChangeId}})
        End If
      Catch ex As Exception
        ' Exceptions are logged as warnings and caught here, so they do not propagate out of the
        ' store message handler.
        _Trace.Warning(ex, "Error in StoreValue_ItemAddedWeak.")
      End Try
    End Sub

    Private Sub StoreValue_ItemChanged(e As Store.ItemChangedMessageArgs)
      Try
        If GetType(T).IsAssignableFrom(e.StoredType) Then
          Me.Events.RaiseBegin(Me.ChangedEvent, New Object() {Me, New ChangedEventArgs With {.ChangeId = e.ChangeId}})
        End If
      Catch ex As Exception
        _Trace.Warning(ex, "Error in StoreValue_ItemChangedWeak.")
      End Try
    End Sub

    Private Sub StoreValue_ItemRemoved(e As Store.ItemRemovedMessageArgs)
      Try
        If GetType(T).IsAssignableFrom(e.StoredType) Then
          Me.Events.RaiseBegin(Me.ChangedEvent, New Object() {Me, New ChangedEventArgs With {.ChangeId = e.ChangeId}})
        End If
      Catch ex As Exception
        _Trace.Warning(ex, "Error in StoreValue_ItemRemovedWeak.")
      End Try
    End Sub

    Private Sub StoreValue_StoreReset(e As Store.StoreResetMessageArgs)
      Try
        ' A reset raises Changed without a type check, since it may affect any T.
        Me.Events.RaiseBegin(Me.ChangedEvent, New Object() {Me, New ChangedEventArgs With {.ChangeId = e.ChangeId}})
      Catch ex As Exception
        _Trace.Warning(ex, "Error in StoreValue_StoreResetWeak.")
      End Try
    End Sub

  End Class
End Namespace
