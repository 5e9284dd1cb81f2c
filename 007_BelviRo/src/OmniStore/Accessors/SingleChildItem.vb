' Presents at most one child of type ChildT under a fixed parent as a single Item property, and
' raises Changed when the store adds, changes or removes such a child of that parent, or is reset.
' Reads and writes run under the store lock. Writing removes any extra children, then exchanges
' the first remaining child for the new value, or adds the value when there is none. Each message
' handler decides under the lock whether the message concerns this parent, then raises Changed
' after the lock is released.
Imports BelviRo.Marshal
Imports BelviRo.Messaging

Namespace OmniStore.Accessors
  Public Class SingleChildItem(Of ChildT As {Class, IStorable}, ParentT As {Class, IStorable, IPersistentStorableParent})
    Private ParentValue As ParentT
    Public ReadOnly Property [Parent] As ParentT
      Get
        Return Me.ParentValue
      End Get
    End Property

    Public Property Item As ChildT
      Get
        Return Me.Store.UsingLock(
          Function()
            ' If the parent is no longer in the store, Item reads Nothing and no children are
            ' queried.
            If Me.Store.IsInStore(Parent) = False Then Return Nothing
            Return Me.Store.GetFirstObject(Of ChildT)(Parent)
          End Function)
      End Get
      Set(value As ChildT)
        Me.Store.UsingLock(
          Sub()
            Dim TheStoredItems As IList(Of ChildT) = Me.Store.GetObjects(Of ChildT)(Me.Parent)
            ' Assigning Nothing removes every child of the parent.
            If value Is Nothing Then
              Me.Store.RemoveAll(TheStoredItems)
            Else
              ' Children beyond the first are removed, leaving one slot; for example, with three
              ' stored children the second and third are removed and the first is exchanged for
              ' value.
              If TheStoredItems.Count > 1 Then
                For Each StoreItem In TheStoredItems.Skip(1)
                  Me.Store.Remove(StoreItem)
                Next
              End If
              Dim FirstItem As ChildT = TheStoredItems.FirstOrDefault
              ' With no existing child, value is added under the parent, as persistent or not per
              ' IsPersistent.
              If FirstItem Is Nothing Then
                If Me.IsPersistent Then
                  Me.Store.AddPersistent(value, Me.Parent)
                Else
                  Me.Store.Add(value, Me.Parent)
                End If
              Else
                ' Exchange replaces the stored child in place rather than removing it and adding
                ' the new one.
                Me.Store.Exchange(FirstItem, value)
              End If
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

    Public Event Changed(TheSender As SingleChildItem(Of ChildT, ParentT), ea As ChangedEventArgs)
    Private Events As New EventMarshaler

    Private _Store_ItemAdded As MessageListener(Of Store, Store.ItemAddedMessageArgs)
    Private _Store_ItemChanged As MessageListener(Of Store, Store.ItemChangedMessageArgs)
    Private _Store_ItemRemoved As MessageListener(Of Store, Store.ItemRemovedMessageArgs)
    Private _Store_StoreReset As MessageListener(Of Store, Store.StoreResetMessageArgs)

    Public Sub New(TheStore As Store, TheParent As ParentT, Optional IsPersistent As Boolean = False)
      Me.StoreValue = TheStore
      Me._Store_ItemAdded = BelviRo.OmniStore.Store.Message_ItemAdded.CreateListener(TheStore, AddressOf StoreValue_ItemAdded, False)
      Me._Store_ItemChanged = BelviRo.OmniStore.Store.Message_ItemChanged.CreateListener(TheStore, AddressOf StoreValue_ItemChanged, False)
      Me._Store_ItemRemoved = BelviRo.OmniStore.Store.Message_ItemRemoved.CreateListener(TheStore, AddressOf StoreValue_ItemRemoved, False)
      Me._Store_StoreReset = BelviRo.OmniStore.Store.Message_StoreReset.CreateListener(TheStore, AddressOf StoreValue_StoreReset, False)
      Me.IsPersistentValue = IsPersistent
      Me.ParentValue = TheParent
    End Sub

    Private Sub StoreValue_ItemAdded(e As Store.ItemAddedMessageArgs)
      Dim ChangeApplies As Boolean = False
      Me.Store.UsingLock(
        Sub()
          ' AndAlso short-circuits, so StoredType is tested for Nothing first; the item must still
          ' be in the store and its parent must be this exact Parent instance.
          If (e.StoredType IsNot Nothing) AndAlso (GetType(ChildT).IsAssignableFrom(e.StoredType)) AndAlso (Me.Store.IsInStore(e.Item)) AndAlso (Me.Store.IsInStore(Me.Parent)) AndAlso (Me.Store.GetParent(e.Item) Is Me.Parent) Then
            ChangeApplies = True
          End If
        End Sub)
      ' Changed is raised after UsingLock returns, so subscribers are not called while the store
      ' lock is held.
      If ChangeApplies Then
        Me.Events.RaiseBegin(Me.ChangedEvent, New Object() {Me, New ChangedEventArgs With {.ChangeId = e.ChangeId}})
      End If
    End Sub

    Private Sub StoreValue_ItemChanged(e As Store.ItemChangedMessageArgs)
      Dim ChangeApplies As Boolean = False
      Me.Store.UsingLock(
        Sub()
          ' Change messages are judged by NewItem, the instance now in the store.
          If (e.StoredType IsNot Nothing) AndAlso (GetType(ChildT).IsAssignableFrom(e.StoredType)) AndAlso (Me.Store.IsInStore(e.NewItem)) AndAlso (Me.Store.IsInStore(Me.Parent)) AndAlso (Me.Store.GetParent(e.NewItem) Is Me.Parent) Then
            ChangeApplies = True
          End If
        End Sub)
      If ChangeApplies Then
        Me.Events.RaiseBegin(Me.ChangedEvent, New Object() {Me, New ChangedEventArgs With {.ChangeId = e.ChangeId}})
      End If
    End Sub

    Private Sub StoreValue_ItemRemoved(e As Store.ItemRemovedMessageArgs)
      Dim ChangeApplies As Boolean = False
      Me.Store.UsingLock(
        Sub()
          ' The removed item is no longer in the store, so its former parent comes from e.Parent
          ' instead of GetParent.
          If (e.StoredType IsNot Nothing) AndAlso (GetType(ChildT).IsAssignableFrom(e.StoredType)) AndAlso (Me.Store.IsInStore(Me.Parent)) AndAlso (e.Parent Is Me.Parent) Then
            ChangeApplies = True
          End If
        End Sub)
      If ChangeApplies Then
        Me.Events.RaiseBegin(Me.ChangedEvent, New Object() {Me, New ChangedEventArgs With {.ChangeId = e.ChangeId}})
      End If
    End Sub

    Private Sub StoreValue_StoreReset(e As Store.StoreResetMessageArgs)
      ' A reset raises Changed unconditionally and without taking the lock.
      Me.Events.RaiseBegin(Me.ChangedEvent, New Object() {Me, New ChangedEventArgs With {.ChangeId = e.ChangeId}})
    End Sub
  End Class
End Namespace
