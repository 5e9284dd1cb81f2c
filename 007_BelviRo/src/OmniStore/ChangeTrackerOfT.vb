Imports BelviRo.Messaging

Namespace OmniStore

  ''' <summary>
  ''' Allows you to track changes in an store.
  ''' </summary>
  ''' <remarks>
  ''' It works by adding a message listener to the store.  When you create a
  ''' change detector, the detector tracks changes at that point in time.  To ensure
  ''' that you can detect changes, this object retains a version number.
  ''' Every time a store change occurs, the version number changes.  If you test
  ''' the version number now and it is different than when you saved it earlier, if was
  ''' changed.  Note that this is not perfect right now since there could be more than one
  ''' change between tests of the version number, but it works for infrequently changing
  ''' item.
  ''' </remarks>
  Public Class ChangeTracker(Of T As {Class, IStorable})
    Inherits ChangeTracker

    ''' <summary>
    ''' Item is Nothing for a reset, because a reset has no single item.
    ''' </summary>
    Public Class ChangedEventArgs
      Inherits EventArgs

      Public ReadOnly Property ChangeType As ChangeTypes
      Public ReadOnly Property Item As T

      Public Sub New(ChangeType As ChangeTypes, Item As T)
        _ChangeType = ChangeType
        _Item = Item
      End Sub

    End Class

    Public Event Changed(TheSender As ChangeTracker(Of T), ea As ChangedEventArgs)

    ''' <summary>
    ''' The typed event fires first and the untyped base event second, so handlers of either event
    ''' see every change.
    ''' </summary>
    Private Sub RaiseChangedEvents(ChangeType As ChangeTypes, Optional Item As T = Nothing)
      RaiseEvent Changed(Me, New ChangedEventArgs(ChangeType, Item))
      RaiseChangedBase()
    End Sub


    ''' <summary>
    ''' This is a flags enum because the constructor tests each bit on its own, so values can be
    ''' combined to pick which store messages are listened to.
    ''' </summary>
    <Flags()>
    Public Enum ChangeTypes

      None = 0

      ItemAdded = 1

      ItemChanged = 2

      ItemRemoved = 4

      Reset = 8

      All = ItemAdded Or ItemChanged Or ItemRemoved Or Reset

    End Enum

    ''' <summary>
    ''' Returns the version of the store.  Each time a change is made to the store, this version changes.
    ''' </summary>
    Public ReadOnly Property Version As ULong
      Get
        Return VersionValue
      End Get
    End Property
    Private VersionValue As ULong

    Private StoreValue As Store

    Public ReadOnly Property Store As Store
      Get
        Return StoreValue
      End Get
    End Property

    ''' <summary>
    ''' A listener is created only for each flag set in ChangeType. The listener fields for the
    ''' other flags stay Nothing. The default, All, listens to all four messages.
    ''' </summary>
    Public Sub New(TheStore As Store, Optional ChangeType As ChangeTypes = ChangeTypes.All)
      StoreValue = TheStore
      _Type = GetType(T)
      If ChangeType.HasFlag(ChangeTypes.ItemAdded) Then _Store_ItemAdded = Store.Message_ItemAdded.CreateListener(TheStore, AddressOf StoreValue_ItemAdded, False)
      If ChangeType.HasFlag(ChangeTypes.ItemChanged) Then _Store_ItemChanged = Store.Message_ItemChanged.CreateListener(TheStore, AddressOf StoreValue_ItemChanged, False)
      If ChangeType.HasFlag(ChangeTypes.ItemRemoved) Then _Store_ItemRemoved = Store.Message_ItemRemoved.CreateListener(TheStore, AddressOf StoreValue_ItemRemoved, False)
      If ChangeType.HasFlag(ChangeTypes.Reset) Then _Store_StoreReset = Store.Message_StoreReset.CreateListener(TheStore, AddressOf StoreValue_Reset, False)
    End Sub

#Region " Store listeners "

    Private Sub ReportChanged(ChangeType As ChangeTypes, Optional Item As T = Nothing)
      ' The version wraps from ULong.MaxValue back to 0 instead of overflowing. It is bumped
      ' before the events fire, so handlers already see the new version.
      If VersionValue = ULong.MaxValue Then
        VersionValue = 0
      Else
        VersionValue += 1UL
      End If
      RaiseChangedEvents(ChangeType, Item)
    End Sub

    Private ReadOnly _Store_ItemAdded As MessageListener(Of Store, Store.ItemAddedMessageArgs)
    Private ReadOnly _Store_ItemChanged As MessageListener(Of Store, Store.ItemChangedMessageArgs)
    Private ReadOnly _Store_ItemRemoved As MessageListener(Of Store, Store.ItemRemovedMessageArgs)
    Private ReadOnly _Store_StoreReset As MessageListener(Of Store, Store.StoreResetMessageArgs)

#End Region

#Region " StoreValue events "

    Private _Type As Type

    Private Sub StoreValue_ItemAdded(e As Store.ItemAddedMessageArgs)
      ' Items that are not a T give Nothing from TryCast and are ignored, leaving the version
      ' unchanged.
      Dim Value As T = TryCast(e.Item, T)
      If Value IsNot Nothing Then ReportChanged(ChangeTypes.ItemAdded, Value)
    End Sub

    Private Sub StoreValue_ItemChanged(e As Store.ItemChangedMessageArgs)
      ' For a change, the new item is the one tested and reported.
      Dim Value As T = TryCast(e.NewItem, T)
      If Value IsNot Nothing Then ReportChanged(ChangeTypes.ItemChanged, Value)
    End Sub

    Private Sub StoreValue_ItemRemoved(e As Store.ItemRemovedMessageArgs)
      Dim Value As T = TryCast(e.Item, T)
      If Value IsNot Nothing Then ReportChanged(ChangeTypes.ItemRemoved, Value)
    End Sub

    Private Sub StoreValue_Reset(e As Store.StoreResetMessageArgs)
      ' A reset is reported whatever T is, and carries no item.
      ReportChanged(ChangeTypes.Reset)
    End Sub

#End Region

  End Class

End Namespace
