' Exposes one IEnumerable(Of T) held in a Store, wrapped in a Storable. Changed is raised when the
' store reports that a storable of that type was added, changed or removed, or that the store was
' reset. The constructor creates four store message listeners, and each handler raises Changed
' through an EventMarshaler, passing on the message's ChangeId. The Items getter reads the first
' matching storable. The setter, under the store's lock, removes every matching storable and then
' adds a new one, either persistent or not depending on the constructor flag.
Imports System.Runtime.CompilerServices
Imports BelviRo.Marshal
Imports BelviRo.Messaging

Namespace OmniStore.Accessors
  <Obsolete>
  Public Class MultipleItems(Of
      T As {Class, IStorable}
      )

    Private ItemsValue As System.Collections.Generic.IEnumerable(Of T)
    Private StoreValue As Store
    Private IsPersistentValue As Boolean
    Public Event Changed(
        TheSender As MultipleItems(Of T),
        ea As ChangedEventArgs
        )
    ''' <summary>
    ''' Changed is raised only through this marshaler's RaiseBegin, never with RaiseEvent directly.
    ''' </summary>
    Private Events As EventMarshaler

    Public Sub New(
        TheStore As Store,
        Optional IsPersistent As Boolean = False
        )
      StoreValue = TheStore
      ' Each listener is kept in a private field, so this instance holds a reference to all four
      ' subscriptions.
      _Store_ItemAdded = New MessageListener(Of Store, Store.ItemAddedMessageArgs)(
          TheStore, Store.Message_ItemAdded, AddressOf StoreValue_ItemAdded, False)
      _Store_ItemChanged = New MessageListener(Of Store, Store.ItemChangedMessageArgs)(
          TheStore, Store.Message_ItemChanged, AddressOf StoreValue_ItemChanged, False)
      _Store_ItemRemoved = New MessageListener(Of Store, Store.ItemRemovedMessageArgs)(
          TheStore, Store.Message_ItemRemoved, AddressOf StoreValue_ItemRemoved, False)
      _Store_StoreReset = New MessageListener(Of Store, Store.StoreResetMessageArgs)(
          TheStore, Store.Message_StoreReset, AddressOf StoreValue_StoreReset, False)
      IsPersistentValue = IsPersistent
      Events = New EventMarshaler
    End Sub

#Region "Handle Store Events"

    Private Sub StoreValue_ItemAdded(
        e As Store.ItemAddedMessageArgs
        )
      ' Only items whose stored type is assignable to Storable(Of IEnumerable(Of T)), the type the
      ' setter stores, raise Changed.
      If GetType(Storable(Of System.Collections.Generic.IEnumerable(Of T))).IsAssignableFrom(e.StoredType) Then
        Events.RaiseBegin(
            ChangedEvent,
            Me,
            New ChangedEventArgs With {.ChangeId = e.ChangeId}
            )
      End If
    End Sub

    Private _Store_ItemAdded As MessageListener(Of Store, Store.ItemAddedMessageArgs)

    Private Sub StoreValue_ItemChanged(
        e As Store.ItemChangedMessageArgs
        )
      If GetType(Storable(Of System.Collections.Generic.IEnumerable(Of T))).IsAssignableFrom(e.StoredType) Then
        Events.RaiseBegin(
            ChangedEvent,
            Me,
            New ChangedEventArgs With {.ChangeId = e.ChangeId}
            )
      End If
    End Sub

    Private _Store_ItemChanged As MessageListener(Of Store, Store.ItemChangedMessageArgs)

    Private Sub StoreValue_ItemRemoved(
        e As Store.ItemRemovedMessageArgs
        )
      If GetType(Storable(Of System.Collections.Generic.IEnumerable(Of T))).IsAssignableFrom(e.StoredType) Then
        Events.RaiseBegin(
            ChangedEvent,
            Me,
            New ChangedEventArgs With {.ChangeId = e.ChangeId}
            )
      End If
    End Sub

    Private _Store_ItemRemoved As MessageListener(Of Store, Store.ItemRemovedMessageArgs)

    ''' <summary>
    ''' Unlike the other handlers there is no StoredType check, so every store reset raises Changed.
    ''' </summary>
    Private Sub StoreValue_StoreReset(
        e As Store.StoreResetMessageArgs
        )
      Events.RaiseBegin(
          ChangedEvent,
          Me,
          New ChangedEventArgs With {.ChangeId = e.ChangeId}
          )
    End Sub

    Private _Store_StoreReset As MessageListener(Of Store, Store.StoreResetMessageArgs)

#End Region

    Public Property Items As System.Collections.Generic.IEnumerable(Of T)
      Get
        ' Returns Nothing when the store holds no storable of this exact wrapper type. If several
        ' exist, only the first is read.
        Dim TheStorable = Store.GetFirstObject(Of Storable(Of System.Collections.Generic.IEnumerable(Of T)))(False)
        If TheStorable IsNot Nothing Then Return TheStorable.Value
        Return Nothing
      End Get
      Set(
          value As System.Collections.Generic.IEnumerable(Of T)
          )
        ' Removal and the following add run inside a single UsingLock callback. Each set therefore
        ' replaces the previous value rather than accumulating storables alongside it.
        Store.UsingLock(
          Sub()
            For Each TheItem In Store.GetObjects(Of Storable(Of System.Collections.Generic.IEnumerable(Of T)))(False)
              Store.Remove(TheItem, True, False)
            Next
            ' This Return exits only the lambda. Setting Nothing leaves the store with no matching
            ' storable, so the getter then returns Nothing.
            If value Is Nothing Then Return
            ' IsPersistent is fixed at construction and selects AddPersistent, called with two
            ' Nothing arguments, or plain Add.
            If IsPersistent Then
              Store.AddPersistent(New Storable(Of System.Collections.Generic.IEnumerable(Of T))(value), Nothing, Nothing)
            Else
              Store.Add(New Storable(Of System.Collections.Generic.IEnumerable(Of T))(value))
            End If
          End Sub)
      End Set
    End Property

    Public ReadOnly Property Store As Store
      Get
        Return StoreValue
      End Get
    End Property

    Public ReadOnly Property IsPersistent As Boolean
      Get
        Return IsPersistentValue
      End Get
    End Property

  End Class
End Namespace
