Imports BelviRo.Marshal
Imports BelviRo.Messaging

Namespace OmniStore.Accessors

  ''' <summary>
  ''' This represents a single item in an store that has a getter and setter.
  ''' </summary>
  Public Class SingleItem(Of T As {Class, IStorable})

    ''' <summary>
    ''' Raised for every add, change or removal whose stored type is T or derived from T, and for
    ''' every store reset. Each raise carries the store's change id.
    ''' </summary>
    Public Event Changed(TheSender As SingleItem(Of T), ea As ChangedEventArgs)

    ''' <param name="lockResource">False: setting Item runs its read and updates without holding the store lock.</param>
    Public Sub New(TheStore As Store, Optional IsPersistent As Boolean = False, Optional lockResource As Boolean = True)
      StoreValue = TheStore
      LockResourceValue = lockResource
      ' All four store messages are always listened to. Unlike ChangeTracker(Of T), there is no
      ' option to choose a subset.
      _Store_ItemAdded = Store.Message_ItemAdded.CreateListener(TheStore, AddressOf StoreValue_ItemAdded, False)
      _Store_ItemChanged = Store.Message_ItemChanged.CreateListener(TheStore, AddressOf StoreValue_ItemChanged, False)
      _Store_ItemRemoved = Store.Message_ItemRemoved.CreateListener(TheStore, AddressOf StoreValue_ItemRemoved, False)
      _Store_StoreReset = Store.Message_StoreReset.CreateListener(TheStore, AddressOf StoreValue_StoreReset, False)
      IsPersistentValue = IsPersistent
    End Sub
    Private LockResourceValue As Boolean

    Public Property Item As T
      Get
        ' Reads the first T using the same False argument that the setter uses to list items.
        Return Store.GetFirstObject(Of T)(False)
      End Get
      Set(value As T)
        ' Unless lockResource was False, the list read and every update run inside one UsingLock
        ' call, so the updates act on the list that was just read.
        Dim Update As Action = Sub()

          Dim Items As IList(Of T) = Store.GetObjects(Of T)(False)
          If value Is Nothing Then
            ' Assigning Nothing removes every stored T.
            Store.RemoveAll(Items, True, False)
          Else

            'If there happens to be more than one, remove the rest.
            If Items.Count > 1 Then
              For Each RemovedItem As T In Items.Skip(1)
                Store.Remove(RemovedItem, True, False)
              Next
            End If

            'Get the first item or nothing.
            Dim Item As T = Items.FirstOrDefault()

            'If the item exists, update it.  Otherwise, add it.
            If Item IsNot Nothing Then
              Store.Exchange(Item, value, False)
            Else

              'Add it with the value, preserving persistence.
              If IsPersistent Then
                ' IsPersistent only matters when nothing is stored yet. An
                ' existing item is exchanged and never added again here.
                Store.AddPersistent(value, Nothing, Nothing)
              Else
                Store.Add(value)
              End If

            End If

          End If

        End Sub
        If LockResourceValue Then Store.UsingLock(Update) Else Update()
      End Set
    End Property

    Public ReadOnly Property Store As Store
      Get
        Return StoreValue
      End Get
    End Property
    Private StoreValue As Store

    Public ReadOnly Property IsPersistent As Boolean
      Get
        Return IsPersistentValue
      End Get
    End Property
    Private IsPersistentValue As Boolean

#Region " StoreValue events "

    Private Sub StoreValue_ItemAdded(e As Store.ItemAddedMessageArgs)
      ' A StoredType of Nothing is ignored. IsAssignableFrom means subclasses of T count as well.
      ' This tests the message's stored type rather than casting the item as ChangeTracker(Of T)
      ' does.
      If e.StoredType IsNot Nothing AndAlso GetType(T).IsAssignableFrom(e.StoredType) Then Events.RaiseBegin(ChangedEvent, Me, New ChangedEventArgs With {.ChangeId = e.ChangeId})
    End Sub
    Private Sub StoreValue_ItemChanged(e As Store.ItemChangedMessageArgs)
      'Only if the type is correct.
      If e.StoredType IsNot Nothing AndAlso GetType(T).IsAssignableFrom(e.StoredType) Then Events.RaiseBegin(ChangedEvent, Me, New ChangedEventArgs With {.ChangeId = e.ChangeId})
    End Sub
    Private Sub StoreValue_ItemRemoved(e As Store.ItemRemovedMessageArgs)
      If e.StoredType IsNot Nothing AndAlso GetType(T).IsAssignableFrom(e.StoredType) Then Events.RaiseBegin(ChangedEvent, Me, New ChangedEventArgs With {.ChangeId = e.ChangeId})
    End Sub
    Private Sub StoreValue_StoreReset(e As Store.StoreResetMessageArgs)
      ' A reset is raised for any T, with no type check.
      Events.RaiseBegin(ChangedEvent, Me, New ChangedEventArgs With {.ChangeId = e.ChangeId})
    End Sub

    Private _Store_ItemAdded As MessageListener(Of Store, Store.ItemAddedMessageArgs)
    Private _Store_ItemChanged As MessageListener(Of Store, Store.ItemChangedMessageArgs)
    Private _Store_ItemRemoved As MessageListener(Of Store, Store.ItemRemovedMessageArgs)
    Private _Store_StoreReset As MessageListener(Of Store, Store.StoreResetMessageArgs)

#End Region

#Region " Events "

    Private Events As New EventMarshaler

#End Region

  End Class

End Namespace
