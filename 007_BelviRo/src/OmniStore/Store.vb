' Keeps IStorable items in memory and indexes them four ways: by node id, by item object identity,
' by every class in each item's base-type chain, and by persistent key, with parent-child links
' between nodes. A Monitor lock on the single MyLock object guards all of it. Adds, removes and
' exchanges need a writable store; each raises a synchronous event while the lock is held, then
' sends a message on a worker pool. Persistent items are also written to an INodeStore on a
' background pool, and Create reloads them and re-links them by persistent key. Writers stamp
' edits with CurrentVersion, and GetChanges returns every node changed since a caller's version
' and then advances the version. A read-only store mirrors a writer by passing those change sets
' to ApplyChanges. Create and AsSnapshot are the only public ways to build a store, and multi-step
' work from other threads should hold the lock through UsingLock or UsingLockContext.
Imports System.Threading
Imports BelviRo.Actions
Imports BelviRo.Disposable
Imports BelviRo.Messaging
Imports BelviRo.Messaging.Args
Imports BelviRo.OmniStore.NodeStores
Imports Serilog

Namespace OmniStore

    ''' <summary>An in-process store of STORABLE data. Accessible by threads that follow the LOCK pattern.</summary>
    Public Class Store

#Region "Message Senders"

        ''' <summary>
        ''' The senders are Shared, so every store instance sends through the same senders and
        ''' handlers tell stores apart by the sender in the arguments. This one fires from
        ''' SavePersistentItem when a save is skipped because the save pool already has 1000 or more
        ''' tasks waiting and DropPersistentSavesOnOverflow is True.
        ''' </summary>
        Public Shared ReadOnly Message_DroppedPersistentSave As New MessageSender(Of Store, DroppedPersistentSaveMessageArgs)("Message_DroppedPersistentSave")

        ''' <summary>Event may have taken too long. Logs after the set time. Handlers should not block and should be quick.</summary>
        Private Shared ReadOnly Property MaximumEventCallTimeWarning As TimeSpan = TimeSpan.FromMinutes(1)

        ''' <summary>Sent AFTER an item is added to the store.</summary>
        Public Shared ReadOnly Message_ItemAdded As New MessageSender(Of Store, ItemAddedMessageArgs)("Message_ItemAdded")

        ''' <summary>Sent AFTER an item or metadata has changed in the store.</summary>
        Public Shared ReadOnly Message_ItemChanged As New MessageSender(Of Store, ItemChangedMessageArgs)("Message_ItemChanged")

        ''' <summary>Sent AFTER an item has been removed from the store.</summary>
        Public Shared ReadOnly Message_ItemRemoved As New MessageSender(Of Store, ItemRemovedMessageArgs)("Message_ItemRemoved")

        ''' <summary>Sent AFTER the store has been reset.</summary>
        Public Shared ReadOnly Message_StoreReset As New MessageSender(Of Store, StoreResetMessageArgs)("Message_StoreReset")

        ''' <summary>Sent AFTER the store successfully loads a persistent item from the persistent node store.</summary>
        Public Shared ReadOnly Message_LoadedPersistentItem As New MessageSender(Of Store, LoadedPersistentItemMessageArgs)("Message_LoadedPersistentItem")

        ''' <summary>Sent AFTER the store fails to load a persistent item from the persistent node store.</summary>
        Public Shared ReadOnly Message_LoadPersistentItemFailed As New MessageSender(Of Store, LoadPersistentItemFailedMessageArgs)("Message_LoadPersistentItemFailed")

        ''' <summary>The amount of time a thread is allowed to spend in a lock-context/synchronized-block.</summary>
        Public Shared Property ThreadLockTimeout As TimeSpan
            Get
                ' A thread that never set its own value gets -1 ms, which Monitor.TryEnter treats
                ' as an infinite wait. On that thread, UsingLock and UsingLockContext therefore
                ' block until the lock is free instead of timing out.
                Return If(ThreadLockTimeoutValue, TimeSpan.FromMilliseconds(-1))
            End Get
            Set(value As TimeSpan)
                ' The backing field is ThreadStatic, so this setter changes the timeout only for
                ' the calling thread. Other threads keep their own value or the infinite default.
                ThreadLockTimeoutValue = value
            End Set
        End Property

#End Region

#Region "Base Properties"

        ''' <summary>True if store supports adding, removing, updating items</summary>
        Public ReadOnly Property IsWritable As Boolean
            Get
                Return IsWritableValue
            End Get
        End Property
        ''' <summary>
        ''' Set in the constructor, set again by Create and set on the new store by AsSnapshot.
        ''' Nothing changes it afterwards, so it is read without taking the lock.
        ''' </summary>
        Private IsWritableValue As Boolean

        ''' <summary>True if changes are being tracked in the store.</summary>
        Public ReadOnly Property IsTrackingChanges As Boolean
            Get
                Return IsTrackingChangesValue
            End Get
        End Property
        ''' <summary>
        ''' Set only by Create, and to False by AsSnapshot. GetChanges throws while it is False, and
        ''' RemoveFromStore records removals in the history only while it is True.
        ''' </summary>
        Private IsTrackingChangesValue As Boolean

        ''' <summary>True when there was a pause in change tracking.</summary>
        Public ReadOnly Property IsTrackingSuspended As Boolean
            Get
                Return IsTrackingSuspendedValue
            End Get
        End Property
        ''' <summary>
        ''' Create sets this to True for tracking stores, and SuspendChangeTracking sets it again.
        ''' Each GetChanges that gets the lock clears it. While it is True, removals are not
        ''' recorded, and the next GetChanges returns every node with TrackingReset set.
        ''' </summary>
        Private IsTrackingSuspendedValue As Boolean

        ''' <summary>Current change version of the store.</summary>
        Public ReadOnly Property CurrentVersion As ULong
            Get
                Return CurrentVersionValue
            End Get
        End Property
        ''' <summary>
        ''' Writable stores start at 1 and read-only stores at 0. Local edits stamp nodes with this
        ''' value. GetChanges raises it by one after reporting, so later edits sort above the
        ''' version a reader has already seen. ApplyChanges sets a reader's value to the LastVersion
        ''' of the set it applied.
        ''' </summary>
        Private CurrentVersionValue As ULong

        ''' <summary>Number of items in store.</summary>
        Public ReadOnly Property Size As Integer
            Get
                ' Counts every node, including children and persistent items still seeking a
                ' parent.
                SyncLock MyLock
                    Return MyStoreNodes.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>Oldest version that can be verified for changes.</summary>
        Public ReadOnly Property OldestHistoricVersion As ULong
            Get
                Return OldestHistoricVersionValue
            End Get
        End Property
        ''' <summary>
        ''' Holds the DeletedVersion of the last removal trimmed from MyRemovedNodes, and 0 when
        ''' nothing has been trimmed since the last reset. A GetChanges caller whose SinceVersion is
        ''' below it can no longer be told of every removal, so it gets a full TrackingReset set
        ''' instead.
        ''' </summary>
        Private OldestHistoricVersionValue As ULong

        ''' <summary>Current Timestamp for the store (in Ticks). After applying changes, returns the timestamp of the last update.</summary>
        Public ReadOnly Property Timestamp As Long
            Get
                ' Until ApplyChanges stores a source timestamp this is a live Stopwatch reading.
                ' Afterwards it stays frozen at the timestamp of the last applied change set.
                ' ApplyChanges is the only place that sets it, and it throws on writable stores,
                ' so a writable store always reports the live value.
                Return If(TimestampValue, Stopwatch.GetTimestamp)
            End Get
        End Property
        Private TimestampValue As Long?

        ''' <summary>Current Timestamp frequency for the store. After applying changes, returns the timestamp frequency of the last update.</summary>
        Public ReadOnly Property TimestampFrequency As Long
            Get
                ' Paired with Timestamp: live Stopwatch.Frequency until a change set is applied,
                ' then the frequency from that set, so ticks from another store's clock can be
                ' converted with the right rate.
                Return If(TimestampFrequencyValue, Stopwatch.Frequency)
            End Get
        End Property
        Private TimestampFrequencyValue As Long?

        ''' <summary>Current UTC time of the store. After applying changes, returns the time of the last update.</summary>
        Public ReadOnly Property TimeUtc As Date
            Get
                ' Like Timestamp, this reports the current UTC time until ApplyChanges freezes it
                ' at the source's time for the last applied set.
                Return If(TimeUtcValue, Date.UtcNow)
            End Get
        End Property
        Private TimeUtcValue As Date?

        ''' <summary>
        ''' When True, SavePersistentItem skips the save and sends Message_DroppedPersistentSave
        ''' once the save pool reports 1000 or more waiting tasks. When False, the save is queued
        ''' regardless of the backlog.
        ''' </summary>
        Public Property DropPersistentSavesOnOverflow As Boolean = True

        ''' <summary>Types tracked in the store.</summary>
        Public ReadOnly Property Types As IEnumerable(Of Type)
            Get
                SyncLock MyLock
                    ' Returns a copy taken under the lock. The type store has a key for every
                    ' class in each item's base-type chain, so classes such as Object appear
                    ' alongside the concrete types, while interfaces never do.
                    Return MyTypeStore.Keys.Distinct.ToList
                End SyncLock
            End Get
        End Property

        ''' <summary>True to log each applied change.</summary>
        Public Property TraceChanges As Boolean

        ''' <summary>Unique ID of this store instance.</summary>
        Public ReadOnly Property InstanceId As Guid
            Get
                Return InstanceIdValue
            End Get
        End Property
        Private InstanceIdValue As Guid

        ''' <summary>
        ''' One logger for all instances, tagged with the Store type as its context.
        ''' </summary>
        Private Shared ReadOnly _Trace As ILogger = Log.Logger.ForContext(Of Store)()

#Region "Persistent Expiration Cleanup"

        ''' <summary>
        ''' Used only to build GetChangesReset: half a minute, or 30000 ms after the CInt
        ''' conversion.
        ''' </summary>
        Private Shared ReadOnly TrackingResetTimeout As TimeSpan = TimeSpan.FromMinutes(0.5)

        ''' <summary>Nodes removed are no longer tracked after this amount of time passes.</summary>
        Private Shared ReadOnly RemovedHistoryTrackingLength As TimeSpan = TimeSpan.FromMinutes(1)

        '''<summary>This determines the resolution at which the STORE's LastPersistentAttachToParent is kept up to date for item's that have no other STORE activity.</summary>
        Private Shared ReadOnly PersistentCleanupInterval As TimeSpan = TimeSpan.FromMinutes(30)

#End Region

        ''' <summary>Type store tracks items by Type (or derived Type).</summary>
        Private MyTypeStore As New Dictionary(Of Type, ICollection(Of Guid))
        ''' <summary>Node store holds the store nodes by ID.</summary>
        Private MyStoreNodes As New Dictionary(Of Guid, StoreNode)
        ''' <summary>Inverted index of items in node store.</summary>
        Private MyStoreNodesByItem As New Dictionary(Of IStorable, StoreNode)(New ItemEqualityComparer)

        ''' <summary>Inverted index of items in node store with set Parent Persistent Key.</summary>
        Private MyStoreNodesBySeekingPersistentKey As New Dictionary(Of String, IList(Of StoreNode))
        ''' <summary>Keeps track of set persistent keys.</summary>
        Private MyStoreNodesByPersistentKey As New Dictionary(Of String, StoreNode)

        ''' <summary>List to save removed nodes so we can detect removals as changes.</summary>
        Private MyRemovedNodes As New Queue(Of RemovedStoreNode)

        ''' <summary>Used to protect the store.</summary>
        Private MyLock As New ReaderWriterLockSlim(LockRecursionPolicy.SupportsRecursion)
        ''' <summary>Thread pool just for events.</summary>
        Private MyEventPool As New ThreadPool(2, 1000000, TimeSpan.FromMilliseconds(10), Threading.ThreadPriority.Normal)
        ''' <summary>Persistent storage for nodes.</summary>
        Private NodeStore As INodeStore = Nothing

        ''' <summary>
        ''' WithEvents lets the Handles clause below attach the Elapsed handler whenever a new timer
        ''' is assigned here.
        ''' </summary>
        Private WithEvents MyPersistentExpirationTimer As Timers.Timer

        ''' <summary>
        ''' Arms a one-shot timer whose first run comes 10 minutes after Create. The Elapsed handler
        ''' re-arms it with PersistentCleanupInterval (30 minutes) after every run.
        ''' </summary>
        Private Sub StartPersistentCleanup()
            MyPersistentExpirationTimer = New Timers.Timer
            MyPersistentExpirationTimer.AutoReset = False
            ' 10 * 1000 * 60 ms is 600000 ms, or ten minutes, for the first pass only.
            MyPersistentExpirationTimer.Interval = 10 * 1000 * 60
            MyPersistentExpirationTimer.Start()
        End Sub

        ''' <summary>
        ''' System.Timers.Timer raises Elapsed on a thread-pool thread, so the cleanup takes the
        ''' store lock itself. AutoReset is False and the timer restarts only in Finally, so passes
        ''' never overlap, and an exception in one pass is logged without stopping later passes.
        ''' </summary>
        Private Sub MyPersistentExpirationTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles MyPersistentExpirationTimer.Elapsed
            Try
                ' Runs the whole refresh-and-expire pass inside the store lock, so other store
                ' callers wait for it.
                CleanupSeekingPersistent()
            Catch ex As Exception
                _Trace.Warning(ex, "Error cleaning up persistent store items.")
            Finally
                ' From the second pass on the timer waits 30 minutes, which sets how coarse the
                ' expiry check below is.
                MyPersistentExpirationTimer.Interval = PersistentCleanupInterval.TotalMilliseconds
                MyPersistentExpirationTimer.Start()
            End Try
        End Sub

        ''' <summary>
        ''' Makes two passes under the store lock. The first pass stamps every attached persistent
        ''' node with the current time and saves it. The second pass removes seeking nodes whose
        ''' expiration has run out since their last recorded attach.
        ''' </summary>
        Private Sub CleanupSeekingPersistent()
            SyncLock MyLock

                'Look for attached persistent nodes, refresh their attach time.
                For Each sn In MyStoreNodes
                    ' Refreshing attached nodes makes LastPersistentAttachToParent lag the real
                    ' attach state by at most one interval. Expiry for a node that later loses its
                    ' parent is then measured from roughly when it was last seen attached.
                    If sn.Value.IsPersistent AndAlso sn.Value.Parent <> Nothing Then
                        sn.Value.LastPersistentAttachToParent = Date.UtcNow
                        ' Every attached persistent node is re-saved on each pass, so the saved
                        ' copy carries the refreshed attach time across reloads.
                        SavePersistentItem(sn.Value)
                    End If
                Next

                Dim nodesToCleanup As New Queue(Of StoreNode)
                ' The dictionary and lists are copied with ToArray because RemoveFromStore edits
                ' the seeking index while this pass collects nodes.
                For Each keyVal In MyStoreNodesBySeekingPersistentKey.ToArray()
                    For Each n In keyVal.Value.ToArray()
                        ' A seeking node with no expiration, or with no recorded attach time, is
                        ' never removed here. Example: with PersistentExpiration of 1 hour and a
                        ' last attach at 09:00, a pass at 10:15 finds 1:15 greater than 1:00 and
                        ' queues the node.
                        If n.PersistentExpiration.HasValue AndAlso n.LastPersistentAttachToParent.HasValue AndAlso (Date.UtcNow - n.LastPersistentAttachToParent.Value) > n.PersistentExpiration.Value Then
                            nodesToCleanup.Enqueue(n)
                        End If
                    Next
                Next

                While nodesToCleanup.Any()
                    ' Non-persistent children of the expired node are removed with it and
                    ' persistent children are detached to seek their own parent key. If the
                    ' expired node is persistent, RemoveFromStore also deletes its stored copy.
                    RemoveFromStore(nodesToCleanup.Dequeue, True, False)
                End While
            End SyncLock
        End Sub

#End Region

#Region "Message Handlers"

#Region "Synchronous"

        ''' <summary>Raised AFTER an item is added to the store.</summary>
        Public Event ItemAdded_Synchronous As EventHandler(Of ItemAddedMessageArgs)

        ''' <summary>Raised AFTER an item or metadata has changed in the store.</summary>
        Public Event ItemChanged_Synchronous As EventHandler(Of ItemChangedMessageArgs)

        ''' <summary>Raised BEFORE an item is removed from the store.</summary>
        Public Event ItemRemoving_Synchronous As EventHandler(Of ItemRemovedMessageArgs)

        ''' <summary>Raised AFTER an item has been removed from the store.</summary>
        Public Event ItemRemoved_Synchronous As EventHandler(Of ItemRemovedMessageArgs)

#End Region

#End Region

#Region "Changes Statistics"

        ''' <summary>Queue of what has changed in the store for the last S amount of time (since last reset) (includes expired items).</summary>
        Private CurrentChangeStatistics As New Queue(Of ChangeInfo)

        ''' <summary>Overall statistics for CurrentChangeStatistics (includes expired items).</summary>
        Private CurrentChangeSummaryValue As New ChangeSummary

        ''' <summary>Maximum amount of time that statistics are maintained in the change statistics.</summary>
        Private Shared ReadOnly MaximumStatisticsS As Integer = 60

        ''' <summary>Overall statistics for CurrentChangeStatistics (includes expired items).</summary>
        Public ReadOnly Property CurrentChangeSummary As ChangeSummary
            Get
                ' Clones under the lock so callers get one consistent set of counts. The summary
                ' holds only Date and Integer fields, so the clone does not change when the store
                ' later updates its own summary.
                SyncLock MyLock
                    Return CurrentChangeSummaryValue.CloneMe
                End SyncLock
            End Get
        End Property

#End Region

#Region "Constructor"

        ''' <summary>
        ''' Private, so stores come only from Create or AsSnapshot, and Create adds the version,
        ''' loading and cleanup setup.
        ''' </summary>
        Private Sub New(IsWritable As Boolean, Optional NodeStore As INodeStore = Nothing)

            ' Substituting a NopNodeStore means NodeStore is never Nothing after construction, so
            ' the persistence paths call it without null checks.
            If NodeStore Is Nothing Then NodeStore = New NopNodeStore
            IsWritableValue = IsWritable
            Me.NodeStore = NodeStore
            ' A new id per instance; GetChanges copies it into StoreChanges.StoreInstanceId so a
            ' reader can check which store a change set came from.
            InstanceIdValue = Guid.NewGuid()

            If IsWritable Then
                ' Only writable stores get the two background threads that drain the ItemChanged
                ' queue.
                Item_Changed_NotificationsStart()
            End If
        End Sub

#End Region

        ''' <summary>Test that each data structure is internally consistent.</summary>
        Public Function TestIsInternallyConsistent() As Boolean
            ' Holds the lock for the whole check so the indexes cannot change between the counts
            ' taken below.
            SyncLock MyLock

                'Test that each data structure tracks roughly the same items.
                '(GreaterThanOrEqualTo rather than EqualTo since removed nodes may or may not be in type store yet.)
                Dim typeCount As Integer = 0
                ' A node is counted once for each class in its base-type chain. A Widget that
                ' derives only from Object adds 2, so the total is compared with >= against the
                ' node count, not with =.
                For Each dicTypeVal In MyTypeStore
                    typeCount += dicTypeVal.Value.Count
                Next
                Dim persistentKeyCount As Integer = 0
                For Each dicNodeVal In MyStoreNodes
                    If dicNodeVal.Value.PersistentKey IsNot Nothing Then persistentKeyCount += 1
                Next
                Dim seekingNodeCount As Integer = 0
                For Each dicSeekVal In MyStoreNodesBySeekingPersistentKey
                    seekingNodeCount += dicSeekVal.Value.Count
                Next

                'Count number of children seeking a parent
                Dim children As Integer = 0
                For Each TheChild In MyStoreNodes
                    ' VB string comparison treats Nothing as equal to "", so only nodes with a
                    ' non-empty ParentPersistentKey are counted as seeking.
                    If TheChild.Value.IsPersistent AndAlso TheChild.Value.ParentPersistentKey <> "" AndAlso TheChild.Value.Parent = Nothing Then
                        children += 1
                    End If
                Next

                ' The plain And evaluates every term, so the parent-child walk runs even when a
                ' count check has already failed.
                Return typeCount >= MyStoreNodes.Count And typeCount >= MyStoreNodesByItem.Count And persistentKeyCount = MyStoreNodesByPersistentKey.Count And seekingNodeCount = children And TestParentChildrenConsistent()
            End SyncLock
        End Function

        ''' <summary>
        ''' For every node, checks that its dictionary key matches its Id and that its parent and
        ''' child links agree in both directions.
        ''' </summary>
        Private Function TestParentChildrenConsistent() As Boolean
            For Each TheNodePair In MyStoreNodes
                'Test that ID is maintained from key to value
                If TheNodePair.Key <> TheNodePair.Value.Id Then
                    Return False
                End If

                Dim TheStoreNode As StoreNode = TheNodePair.Value
                If Not TestParentConsistent(TheStoreNode) OrElse Not TestChildrenConsistent(TheStoreNode) Then
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' A node that names a parent must appear in that parent's Children list.
        ''' </summary>
        Private Function TestParentConsistent(TheStoreNode As StoreNode) As Boolean
            'Test that our parent has the correct information
            If TheStoreNode.Parent <> Nothing Then
                Dim ParentNode As StoreNode = MyStoreNodes(TheStoreNode.Parent)
                If ParentNode Is Nothing Then Return False
                If ParentNode.Children Is Nothing Then Return False
                If Not ParentNode.Children.Contains(TheStoreNode.Id) Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Every id in a node's Children must belong to a node whose Parent points back to this
        ''' node.
        ''' </summary>
        Private Function TestChildrenConsistent(TheStoreNode As StoreNode) As Boolean
            'Test that our children have the correct information
            If TheStoreNode.Children IsNot Nothing Then
                For Each ChildId In TheStoreNode.Children
                    Dim ChildNode As StoreNode = MyStoreNodes(ChildId)
                    If ChildNode Is Nothing Then Return False
                    If ChildNode.Parent <> TheStoreNode.Id Then Return False
                Next
            End If
            Return True
        End Function

        ''' <summary>Test that two stores are completely equivalent apart from object references.</summary>
        Public Function TestIsEquivalent(TheOtherStore As Store) As Boolean

            ' Compares the five indexes one at a time, each first by count and then by membership.
            ' Any mismatch returns False immediately.
            If MyTypeStore.Count <> TheOtherStore.MyTypeStore.Count Then Return False
            For Each Entry In Me.MyTypeStore
                Dim theOtherCol As ICollection(Of Guid) = Nothing
                If Not TheOtherStore.MyTypeStore.TryGetValue(Entry.Key, theOtherCol) Then Return False
                'Confirm each value approximately matches (not true equality)
                If theOtherCol.Count <> Entry.Value.Count Then Return False
                ' Ids are matched by a linear scan of the other collection, so this part costs the
                ' product of the two set sizes for each type.
                For Each TheId In Entry.Value
                    Dim EntryFound As Boolean = False
                    For Each TheOtherId In theOtherCol
                        If TheId.Equals(TheOtherId) Then
                            EntryFound = True
                            Exit For
                        End If
                    Next
                    If Not EntryFound Then Return False
                Next
            Next

            If MyStoreNodes.Count <> TheOtherStore.MyStoreNodes.Count Then Return False
            For Each Entry In Me.MyStoreNodes
                Dim theOtherVal As StoreNode = Nothing
                If Not TheOtherStore.MyStoreNodes.TryGetValue(Entry.Key, theOtherVal) Then Return False
                'Confirm each value approximately matches (not true equality)
                If Not theOtherVal.Equals(Entry.Value) Then Return False
            Next

            If MyStoreNodesByItem.Count <> TheOtherStore.MyStoreNodesByItem.Count Then Return False
            For Each Entry In Me.MyStoreNodesByItem
                Dim ItemKey As IStorable = Nothing
                ' The item index compares by reference, so a lookup with this store's object would
                ' never find the other store's copy. Scanning with Equals pairs equal items held
                ' as different objects. If several match, the last one found is used.
                For Each TheOtherKey In TheOtherStore.MyStoreNodesByItem
                    If TheOtherKey.Key.Equals(Entry.Key) Then
                        ItemKey = TheOtherKey.Key
                    End If
                Next
                If ItemKey Is Nothing Then Return False
                ' ItemKey is the other store's own object, so the identity-based indexer finds its
                ' node.
                If Not TheOtherStore.MyStoreNodesByItem(ItemKey).Equals(Entry.Value) Then Return False
            Next

            If MyStoreNodesBySeekingPersistentKey.Count <> TheOtherStore.MyStoreNodesBySeekingPersistentKey.Count Then Return False
            For Each Entry In Me.MyStoreNodesBySeekingPersistentKey
                Dim theOtherVal As IList(Of StoreNode) = Nothing
                If Not TheOtherStore.MyStoreNodesBySeekingPersistentKey.TryGetValue(Entry.Key, theOtherVal) Then Return False
                'Confirm each value approximately matches (not true equality)
                If theOtherVal.Count <> Entry.Value.Count Then Return False
                For Each TheNode In Entry.Value
                    Dim EntryFound As Boolean = False
                    For Each TheOtherNode In theOtherVal
                        If TheNode.Equals(TheOtherNode) Then
                            EntryFound = True
                            Exit For
                        End If
                    Next
                    If Not EntryFound Then Return False
                Next
            Next

            If MyStoreNodesByPersistentKey.Count <> TheOtherStore.MyStoreNodesByPersistentKey.Count Then Return False
            For Each Entry In Me.MyStoreNodesByPersistentKey
                Dim theOtherVal As StoreNode = Nothing
                If Not TheOtherStore.MyStoreNodesByPersistentKey.TryGetValue(Entry.Key, theOtherVal) Then Return False
                'Confirm each value approximately matches (not true equality)
                If Not theOtherVal.Equals(Entry.Value) Then Return False
            Next

            Return True
        End Function

#Region "Construction / Deconstruction"

        ''' <summary>Create a new store with the set writability, change tracking and change tracking suspended.</summary>
        ''' <param name="IsWritable">Used for create, remove, update, exchange.</param>
        ''' <param name="IsTrackingChanges">Used for change tracking.</param>
        Public Shared Function Create(IsWritable As Boolean, IsTrackingChanges As Boolean, Optional NodeStore As INodeStore = Nothing) As Store
            ' Create new store
            Dim store As New Store(IsWritable, NodeStore)
            store.IsWritableValue = IsWritable
            ' Writers start at 1 so that a reader starting at 0 sees every node stamped at version
            ' 1 as newer.
            If IsWritable Then store.CurrentVersionValue = 1 Else store.CurrentVersionValue = 0
            store.IsTrackingChangesValue = IsTrackingChanges

            If IsWritable Then
                ' Loading runs before the caller gets the store. Loaded nodes are added with
                ' version 1 and raise the usual ItemAdded event and message.
                store.LoadPersistentItems()
            End If

            If IsTrackingChanges Then
                ' Starting suspended makes the first GetChanges return every node, loaded ones
                ' included, with TrackingReset set.
                store.IsTrackingSuspendedValue = True
            End If

            'Allow all persistent nodes to see the store before anyone else.
            If IsWritable Then
                'Iterate over nodes
                For Each sn In store.MyStoreNodes.ToArray()
                    ' The node list is copied first because Upgrade receives the store and may add
                    ' or remove items. Only loaded persistent nodes can be present at this point,
                    ' so upgrades run before any outside caller can see the store.
                    Dim upgradableStorable As IUpgradableStorable = TryCast(sn.Value.Item, IUpgradableStorable)
                    If upgradableStorable IsNot Nothing Then
                        upgradableStorable.Upgrade(store)
                    End If
                Next
            End If

            ' Starts the timer even for read-only stores. With nothing persistent, its passes find
            ' no work.
            store.StartPersistentCleanup()

            Return store
        End Function

#End Region

#Region "Persistent Store"

        ''' <summary>Called to load items during construction.</summary>
        Private Sub LoadPersistentItems()

            Dim WasParentNodeLoaded As New System.Collections.Generic.HashSet(Of Guid)

            If NodeStore IsNot Nothing Then
                Dim storedNodes As IEnumerable(Of PersistentNode) = Nothing
                Try
                    ' ToList forces the whole enumeration inside the Try, so a deserialization
                    ' failure anywhere logs one warning, sends one LoadPersistentItemFailed
                    ' message and loads nothing from this call.
                    storedNodes = NodeStore.LoadNodes(Me).ToList()
                Catch ex As Exception
                    _Trace.Warning(ex, "Error deserializing persistent nodes from persistent node store.")
                    Message_LoadPersistentItemFailed.SendMessage(New LoadPersistentItemFailedMessageArgs(Me) With {.LoadError = ex})
                End Try

                If storedNodes IsNot Nothing Then
                    For Each LoadedNode In storedNodes

                        If LoadedNode.Node IsNot Nothing AndAlso WasParentNodeLoaded.Contains(LoadedNode.Node.Id) Then Continue For

                        ' Entries missing either the item or the node are skipped with a warning
                        ' and a failure message. The rest of the load continues.
                        If LoadedNode.Item Is Nothing OrElse LoadedNode.Node Is Nothing Then
                            _Trace.Warning("Error deserializing persistent node from persistent node store. Item or Node is nothing. (Item={item}, Node={node})", LoadedNode.Item, LoadedNode.Node)
                            Message_LoadPersistentItemFailed.SendMessage(New LoadPersistentItemFailedMessageArgs(Me) With {.LoadError = New Exception("Item or Node is nothing.")})
                            Continue For
                        End If

                        ' Saved parent ids and child lists are discarded. AddToStore rebuilds
                        ' links purely from persistent keys, attaching a loaded child when its
                        ' parent key is already indexed and otherwise leaving it to seek.
                        Dim LoadedStoreNode As StoreNode = LoadedNode.Node

                        'Make sure is not a parent-child relationships
                        LoadedStoreNode.Parent = Nothing
                        LoadedStoreNode.Children = Nothing
                        ' Saves clear ItemType, so it is restored from the runtime type of the
                        ' deserialized item.
                        LoadedStoreNode.ItemType = LoadedNode.Item.GetType
                        LoadedStoreNode.Item = LoadedNode.Item

                        Try
                            ' Passing True stamps the loaded node with the current version. A
                            ' duplicate node id raises StoreArgumentException, which is reported
                            ' and skipped.
                            AddToStore(LoadedStoreNode, True)
                        Catch ex As StoreArgumentException
                            _Trace.Warning(ex, "Error adding persistent node to store (node store).")
                            Message_LoadPersistentItemFailed.SendMessage(New LoadPersistentItemFailedMessageArgs(Me) With {.LoadError = ex})
                            Continue For
                        End Try

                        ' Sent only after AddToStore succeeded, so every item named here is in the
                        ' store.
                        Message_LoadedPersistentItem.SendMessage(New LoadedPersistentItemMessageArgs(Me) With {.Item = LoadedStoreNode.Item})
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Callers hold the store lock. The node is cloned here, before queuing, so the background
        ''' save sees the node as it was at call time even if the store changes it later.
        ''' </summary>
        Private Sub SavePersistentItem(TheNode As StoreNode)

            ' Checked before any cloning, so a dropped save costs only the message. The waiting
            ' count is sampled without holding anything, so it is approximate under concurrent
            ' saves.
            If DropPersistentSavesOnOverflow AndAlso _PersistentSaveThreadPool.WaitingTaskCount >= 1000 Then
                Message_DroppedPersistentSave.SendMessage(New DroppedPersistentSaveMessageArgs(Me))
                Return
            End If

            'Don't save parent-child relationships.
            Dim NodeToSave As StoreNode = TheNode.CloneMe(True)
            ' Parent and child links are stripped because they are rebuilt from persistent keys on
            ' load.
            NodeToSave.Parent = Nothing
            NodeToSave.Children = Nothing

            ' The save runs on _PersistentSaveThreadPool, off the caller's thread and outside the
            ' store lock.
            _PersistentSaveThreadPool.Run(Sub()
                                              RetryBlock.Run(Sub()
                                                                 ' Types the node store cannot save are skipped
                                                                 ' silently, with no failure message.
                                                                 If NodeStore.CanSave(NodeToSave.ItemType) Then
                                                                     Dim PersistentNodeToSave As New PersistentNode
                                                                     PersistentNodeToSave.Node = NodeToSave.CloneMe(True)
                                                                     PersistentNodeToSave.Item = PersistentNodeToSave.Node.Item
                                                                     PersistentNodeToSave.Node.Parent = Nothing  ' Don't save these, don't trust them, recreate.
                                                                     PersistentNodeToSave.Node.Children = Nothing
                                                                     ' ItemType and Item are cleared on the saved node
                                                                     ' because the item travels in PersistentNodeToSave.Item. Loading
                                                                     ' restores ItemType from the item's runtime type.
                                                                     PersistentNodeToSave.Node.ItemType = Nothing
                                                                     PersistentNodeToSave.Node.Item = Nothing

                                                                     NodeStore.TrySaveNode(PersistentNodeToSave.Node.Id, PersistentNodeToSave)
                                                                 End If
                                                             End Sub,
                                                             Sub(C As RetryBlock.RetryControl(Of Exception))
                                                                 ' Retries after each of the first nine failures with
                                                                 ' a 100 ms pause, so a node gets at most ten
                                                                 ' attempts and about 900 ms of waiting before
                                                                 ' RetryBlock stops retrying.
                                                                 If C.FailureCount < 10 Then
                                                                     C.ShouldRetry = True
                                                                     Thread.Sleep(100)
                                                                 End If
                                                             End Sub,
                                                             Options:=Nothing)
                                          End Sub, Nothing)
        End Sub

        ''' <summary>
        ''' Deletes the stored copy by node id with the same retry policy as saves: ten attempts,
        ''' 100 ms apart. Anything that escapes RetryBlock.Run is logged, not thrown, so a failed
        ''' delete never stops a removal.
        ''' </summary>
        Private Sub DeletePersistentItem(TheNode As StoreNode)
            Try
                RetryBlock.Run(Sub()
                                   NodeStore.TryDeleteNode(TheNode.Id)
                               End Sub,
                               Sub(C As RetryBlock.RetryControl(Of Exception))
                                   If C.FailureCount < 10 Then
                                       C.ShouldRetry = True
                                       Thread.Sleep(100)
                                   End If
                               End Sub,
                               Options:=Nothing)
            Catch ex As Exception
                _Trace.Warning(ex, "Unable to delete persistent item from store.")
            End Try
        End Sub

        ''' <summary>
        ''' Seekers are grouped under the parent key they wait for. Each list is created on first
        ''' use with room for two, and nodes are appended in the order they start seeking.
        ''' </summary>
        Private Sub AddToSeekingPersistentKey(TheNode As StoreNode)
            Dim DirectParentsSeeking As IList(Of StoreNode) = Nothing
            If Not MyStoreNodesBySeekingPersistentKey.TryGetValue(TheNode.ParentPersistentKey, DirectParentsSeeking) Then
                DirectParentsSeeking = New List(Of StoreNode)(2)
                MyStoreNodesBySeekingPersistentKey.Add(TheNode.ParentPersistentKey, DirectParentsSeeking)
            End If
            DirectParentsSeeking.Add(TheNode)
        End Sub

        ''' <summary>
        ''' An emptied list is removed with its key, so every key left in the index has at least one
        ''' seeker. The Count &gt; 0 shortcuts in AddToStore, Exchange and UpdatePersistentKey rely
        ''' on this.
        ''' </summary>
        Private Sub RemoveFromSeekingPersistentKey(TheNode As StoreNode)
            Dim DirectParentsSeeking As IList(Of StoreNode) = Nothing
            If MyStoreNodesBySeekingPersistentKey.TryGetValue(TheNode.ParentPersistentKey, DirectParentsSeeking) Then
                DirectParentsSeeking.Remove(TheNode)
                If DirectParentsSeeking.Count = 0 Then
                    MyStoreNodesBySeekingPersistentKey.Remove(TheNode.ParentPersistentKey)
                End If
            End If
        End Sub

#End Region

#Region "Create"

        ''' <summary>
        ''' The type parameter is not used; this forwards to the versioned overload so that generic
        ''' and non-generic adds behave identically.
        ''' </summary>
        Private Sub AddToStore(Of T As IStorable)(TheNode As StoreNode)
            AddToStore(TheNode, True)
        End Sub

        ''' <summary>
        ''' Callers hold the store lock. The steps are: index the node, register its own persistent
        ''' key, attach any waiting children, link the node to its own parent or let it seek, hook
        ''' item changes, then raise the synchronous event and queue the message.
        ''' </summary>
        Private Sub AddToStore(TheNode As StoreNode, ShouldSetVersion As Boolean)

            'Make sure node isn't tracked in store.
            If MyStoreNodes.ContainsKey(TheNode.Id) Then
                ' Checked before anything is touched, so a duplicate id leaves the store
                ' unchanged.
                Throw New StoreArgumentException($"Node ID '{TheNode.Id}' is a duplicate. Cannot add to store.", "TheNode")
            End If

            ' True for local adds and loads. ApplyChanges passes False so a reader's nodes keep
            ' the version numbers assigned by the source store.
            If ShouldSetVersion Then
                TheNode.ChangedVersion = CurrentVersion
                TheNode.ChangedMetadataVersion = CurrentVersion
                TheNode.CreatedVersion = CurrentVersion
            End If

            'Update type store and node store so store data points can be used in the add
            AddToTypeStore(TheNode)
            ' MyStoreNodesByItem compares by reference, so adding the same object twice fails at
            ' the next line, while two separate objects that are equal are stored as separate
            ' items.
            MyStoreNodes.Add(TheNode.Id, TheNode)
            MyStoreNodesByItem.Add(TheNode.Item, TheNode)

            'Update value of persistent key and add it to the store.
            Dim TheStorableWithParentPersistentKeySupport As IPersistentStorableParent = TryCast(TheNode.Item, IPersistentStorableParent)
            ' Only items implementing IPersistentStorableParent get a persistent key. Their key is
            ' read from the item at add time.
            If TheStorableWithParentPersistentKeySupport IsNot Nothing Then
                TheNode.PersistentKey = TheStorableWithParentPersistentKeySupport.GetPersistentKey
                'Do not check for duplicates for persistent key during loading of the store.
                MyStoreNodesByPersistentKey(TheNode.PersistentKey) = TheNode

                ' Handle parent persistent key attachment of seeking pk items.
                If MyStoreNodesBySeekingPersistentKey.Count > 0 Then
                    Dim TheDirectParentsSeeking As IList(Of StoreNode) = Nothing
                    If MyStoreNodesBySeekingPersistentKey.TryGetValue(TheNode.PersistentKey, TheDirectParentsSeeking) Then
                        'One or more children were seeking this parent key. Attach all children to this parent.
                        For Each TheChildToAttach In TheDirectParentsSeeking
                            ' Each waiting child is linked both ways, stamped with the attach time
                            ' and a new metadata version, and reported through
                            ' ItemChanged_Synchronous. Only that synchronous event is raised for
                            ' it; no message is queued.
                            AddToParent(TheNode, TheChildToAttach.Id)
                            TheChildToAttach.Parent = TheNode.Id
                            TheChildToAttach.LastPersistentAttachToParent = Date.UtcNow
                            TheChildToAttach.ChangedMetadataVersion = CurrentVersion
                            RaiseEvent ItemChanged_Synchronous(Me, New ItemChangedMessageArgs(Me) With {.OldItem = TheChildToAttach.Item, .NewItem = TheChildToAttach.Item, .StoredType = TheChildToAttach.ItemType, .ParentPersistentKey = TheChildToAttach.ParentPersistentKey, .FromPropertyChange = False, .ObjectId = TheChildToAttach.Id, .ParentObjectId = TheChildToAttach.Parent, .Parent = TheNode.Item, .IsPersistent = TheChildToAttach.IsPersistent, .IsSeekingParent = TheChildToAttach.ParentPersistentKey IsNot Nothing AndAlso TheChildToAttach.Parent = Nothing})
                        Next
                        ' All seekers under this key are now attached, so the whole key is dropped
                        ' from the seeking index.
                        MyStoreNodesBySeekingPersistentKey.Remove(TheNode.PersistentKey)
                    End If
                End If
            Else
                ' Items that cannot be persistent parents end up with no key, whatever the node
                ' carried in.
                TheNode.PersistentKey = Nothing
            End If

            ' Attach this node to its persistent parent, or have it seek the parent.
            Dim TheDirectParent As StoreNode = Nothing
            ' Nodes added with an explicit parent object have no ParentPersistentKey, so this
            ' block leaves their Parent as the caller set it.
            If TheNode.ParentPersistentKey IsNot Nothing Then
                If MyStoreNodesByPersistentKey.TryGetValue(TheNode.ParentPersistentKey, TheDirectParent) Then
                    ' The parent is found through the key index, so a child added after its parent
                    ' attaches immediately.
                    AddToParent(TheDirectParent, TheNode.Id)
                    TheNode.Parent = TheDirectParent.Id
                    TheNode.LastPersistentAttachToParent = Date.UtcNow
                Else
                    ' No parent holds the key yet, so the node waits in the seeking index. A later
                    ' add, exchange or key update that produces the key attaches it, and the
                    ' cleanup timer may remove it after PersistentExpiration.
                    TheNode.Parent = Nothing
                    AddToSeekingPersistentKey(TheNode)
                End If
            End If

            ' From here on, any Changed event from the item reaches Item_Changed. RemoveFromStore,
            ' UpdateNodeInStore, Exchange and ResetChanges detach it again.
            AddHandler TheNode.Item.Changed, AddressOf Item_Changed

            ' ChangeId is the id set by the enclosing UsingLockContext, if any. IsSeekingParent is
            ' True only for a node that has a parent key but no attached parent.
            Dim AddedEventArgs As New ItemAddedMessageArgs(Me) With {.Item = TheNode.Item, .StoredType = TheNode.ItemType, .ParentPersistentKey = TheNode.ParentPersistentKey, .ObjectId = TheNode.Id, .ChangeId = _ChangeId, .ParentObjectId = TheNode.Parent, .IsPersistent = TheNode.IsPersistent, .IsSeekingParent = TheNode.ParentPersistentKey IsNot Nothing AndAlso TheNode.Parent = Nothing}
            ' When a change set is being applied (ShouldSetVersion False), the event carries
            ' ParentObjectId but no Parent item.
            If ShouldSetVersion AndAlso TheNode.Parent <> Nothing Then
                AddedEventArgs.Parent = MyStoreNodes(TheNode.Parent).Item
            End If

            ' Synchronous handlers run on the adding thread while the store lock is held. The
            ' message goes to MyEventPool and runs later, outside the lock.
            RaiseEvent ItemAdded_Synchronous(Me, AddedEventArgs)
            ' If TryRun returns False, only a warning is logged here. Inside the pool, the send is
            ' timed and a send that lasts longer than one minute is logged.
            If Not MyEventPool.TryRun(Sub()
                                          Dim timer As Stopwatch = Stopwatch.StartNew
                                          Message_ItemAdded.SendMessage(AddedEventArgs)
                                          If timer.Elapsed > MaximumEventCallTimeWarning Then
                                              _Trace.Warning(" Event ItemAdded took too long ({elapsed}) on '{itemType}'.", timer.Elapsed, TheNode.ItemType)
                                          End If
                                      End Sub, Nothing) Then

                _Trace.Warning("Event ItemAdded cannot run.")
            End If

        End Sub

        ''' <summary>
        ''' Adds the node id to the set for its type and for each base class up to Object. For a
        ''' Widget deriving from Base, the id goes into the Widget, Base and Object sets, which is
        ''' why queries by a base class also find derived items.
        ''' </summary>
        Private Sub AddToTypeStore(TheNode As StoreNode)
            Dim CurrentType As Type = If(TheNode.ItemType, TheNode.Item.GetType)
            Do
                Dim NodeIds As ICollection(Of Guid) = Nothing
                If Not MyTypeStore.TryGetValue(CurrentType, NodeIds) Then
                    NodeIds = New System.Collections.Generic.HashSet(Of Guid)
                    MyTypeStore.Add(CurrentType, NodeIds)
                End If
                NodeIds.Add(TheNode.Id)
                CurrentType = CurrentType.BaseType
            Loop While CurrentType IsNot Nothing
        End Sub

#End Region

#Region "Delete"

        ''' <summary>The TheItem storable is removed from the store. You probably want to remove associated Storables.</summary>
        Private Sub RemoveFromStore(TheNode As StoreNode, ShouldRemoveChildren As Boolean, ShouldRemovePersistent As Boolean)
            ' The item is unhooked first, so changes it raises during the rest of the removal no
            ' longer reach the store.
            RemoveHandler TheNode.Item.Changed, AddressOf Item_Changed

            Dim TheParentNode As StoreNode = Nothing
            If TheNode.Parent <> Nothing Then
                ' The parent node is captured before any links change, so both the events and the
                ' final unlink can use it.
                TheParentNode = GetStoreNode(TheNode.Parent)
            End If
            Dim RemovedEventArgs As New ItemRemovedMessageArgs(Me) With {.Item = TheNode.Item, .Parent = If(TheParentNode IsNot Nothing, TheParentNode.Item, Nothing), .ParentPersistentKey = TheNode.ParentPersistentKey, .StoredType = TheNode.ItemType, .ObjectId = TheNode.Id, .ChangeId = _ChangeId, .ParentObjectId = TheNode.Parent, .IsPersistent = TheNode.IsPersistent, .IsSeekingParent = TheNode.ParentPersistentKey IsNot Nothing AndAlso TheNode.Parent = Nothing}
            ' ItemRemoving is raised before any index changes, so handlers still see the item, its
            ' parent and its children in the store.
            RaiseEvent ItemRemoving_Synchronous(Me, RemovedEventArgs)

            'Detach node's parent and children
            If TheNode.Children IsNot Nothing Then
                ' Iterates over a copy because removing a child calls RemoveFromParent on this
                ' node, which edits this node's Children while the loop is running.
                For Each TheChildId As Guid In New List(Of Guid)(TheNode.Children)
                    Dim TheChild As StoreNode = GetStoreNode(TheChildId)
                    If TheChild IsNot Nothing Then
                        ' A child is removed with this node when it is non-persistent and
                        ' ShouldRemoveChildren is set, or whenever ShouldRemovePersistent is set.
                        ' Example: with True, False a plain child is removed and a persistent
                        ' child is detached.
                        If (ShouldRemoveChildren AndAlso Not TheChild.IsPersistent) OrElse ShouldRemovePersistent Then
                            'Remove child (too)
                            RemoveFromStore(TheChild, ShouldRemoveChildren, ShouldRemovePersistent)
                        Else
                            'Detach parent link from child, child will remain tracked as an item in the store.
                            TheChild.Parent = Nothing
                            ' A detached persistent child goes back to seeking its
                            ' ParentPersistentKey, so if a node with that key is added later the
                            ' child re-attaches. A detached non-persistent child simply becomes a
                            ' top-level item.
                            If TheChild.IsPersistent Then
                                AddToSeekingPersistentKey(TheChild)
                            End If
                        End If
                    Else
                        _Trace.Warning("Node in store has a child id, but that id is not in store. (ChildId={childId})", TheChildId)
                    End If
                Next
            End If

            'Update deleted version and add node to removed node list.
            If IsTrackingChanges AndAlso Not IsTrackingSuspended Then
                ' Removals are recorded only while tracking is on and not suspended. Each recorded
                ' removal is stamped with the current version so GetChanges can report it to
                ' readers whose version is older.
                TheNode.DeletedVersion = CurrentVersion
                MyRemovedNodes.Enqueue(New RemovedStoreNode(TheNode))
            End If

            'Remove node from types store and node store so it can't be seen
            RemoveFromTypeStore(TheNode)
            ' After this line, lookups by id or by item no longer find the node.
            MyStoreNodes.Remove(TheNode.Id)
            MyStoreNodesByItem.Remove(TheNode.Item)

            ' Remove seeking persistent key
            If TheNode.ParentPersistentKey IsNot Nothing AndAlso TheNode.Parent = Nothing Then
                ' Only a node that was still seeking is in the seeking index, and that is exactly
                ' the condition tested here.
                RemoveFromSeekingPersistentKey(TheNode)
            End If

            ' Remove persistent key
            If TheNode.PersistentKey IsNot Nothing Then
                ' Frees the key so another item can be added with it.
                MyStoreNodesByPersistentKey.Remove(TheNode.PersistentKey)
            End If

            'Remove from parent
            If TheNode.Parent <> Nothing AndAlso TheParentNode IsNot Nothing Then
                ' Uses the parent node captured at the start, so the parent loses this child id
                ' and gets a new metadata version.
                RemoveFromParent(TheParentNode, TheNode.Id)
            End If

            'Delete persistent items
            If TheNode.IsPersistent Then
                ' Queued on the save pool behind any save of this node still waiting, so no save
                ' writes the file again after the delete.
                _PersistentSaveThreadPool.Run(Sub() DeletePersistentItem(TheNode))
            End If

            ' ItemRemoved runs after every index has changed, so synchronous handlers no longer
            ' find the item; the message is then timed and sent on MyEventPool.
            RaiseEvent ItemRemoved_Synchronous(Me, RemovedEventArgs)
            If Not MyEventPool.TryRun(Sub()
                                          Dim timer As Stopwatch = Stopwatch.StartNew
                                          Message_ItemRemoved.SendMessage(RemovedEventArgs)
                                          If timer.Elapsed > MaximumEventCallTimeWarning Then
                                              _Trace.Warning("Event ItemRemoved took too long ({elapsed}) on '{itemTypeName}'.", timer.Elapsed, TheNode.ItemType.Name)
                                          End If
                                      End Sub, Nothing) Then

                _Trace.Warning("Event ItemRemoved cannot run.")
            End If

        End Sub

        ''' <summary>
        ''' Mirrors AddToTypeStore but starts from ItemType alone. Sets emptied by the removal are
        ''' dropped, so Types and GetObjects never return an empty type entry.
        ''' </summary>
        Private Sub RemoveFromTypeStore(TheNode As StoreNode)
            Dim CurrentType As Type = TheNode.ItemType
            Do
                Dim NodeIds As ICollection(Of Guid) = Nothing
                If MyTypeStore.TryGetValue(CurrentType, NodeIds) Then
                    If Not NodeIds.Remove(TheNode.Id) Then
                        _Trace.Warning("Unable to remove node from type store. Node not found under specified type. (NodeId={nodeId}, ItemTypeName={itemTypeName})", TheNode.Id, CurrentType.Name)
                    End If
                    If NodeIds.Count = 0 Then
                        MyTypeStore.Remove(CurrentType)
                    End If
                End If
                CurrentType = CurrentType.BaseType
            Loop While CurrentType IsNot Nothing
        End Sub

        ''' <summary>
        ''' Creates Children on first use with room for two. The parent's metadata version is bumped
        ''' so GetChanges reports the new link. Duplicate ids are not checked here.
        ''' </summary>
        Private Sub AddToParent(TheParent As StoreNode, TheItemId As Guid)

            'Setup children if they don't already exist.
            If TheParent.Children Is Nothing Then
                TheParent.Children = New List(Of Guid)(2)
            End If
            TheParent.Children.Add(TheItemId)
            TheParent.ChangedMetadataVersion = CurrentVersion
        End Sub

        ''' <summary>
        ''' An emptied Children list is set to Nothing, which keeps Children either Nothing or
        ''' non-empty. The child queries rely on this to return early when Children is Nothing.
        ''' </summary>
        Private Sub RemoveFromParent(TheParent As StoreNode, TheItemId As Guid)
            If TheParent.Children IsNot Nothing Then
                TheParent.ChangedMetadataVersion = CurrentVersion
                TheParent.Children.Remove(TheItemId)
                'Set DirectParent.Children to nothing if the collection is empty
                If TheParent.Children.Count = 0 Then
                    TheParent.Children = Nothing
                End If
            End If
        End Sub

#End Region

#Region "Find"

        ''' <summary>
        ''' Looks up by object identity through ItemEqualityComparer. Returns Nothing for an item
        ''' that is not in the store instead of throwing.
        ''' </summary>
        Private Function GetStoreNodeFor(TheItem As IStorable) As StoreNode
            Dim FindNode As StoreNode = Nothing
            If MyStoreNodesByItem.TryGetValue(TheItem, FindNode) Then
                Return FindNode
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Finds the node whose own persistent key matches, or returns Nothing.
        ''' </summary>
        Private Function GetStoreNodeFor(ThePersistentKey As String) As StoreNode
            Dim FindNode As StoreNode = Nothing
            If MyStoreNodesByPersistentKey.TryGetValue(ThePersistentKey, FindNode) Then
                Return FindNode
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the live list from the seeking index, or an empty array when nothing seeks the
        ''' key. The result is never Nothing.
        ''' </summary>
        Private Function GetStoreNodesSeekingParentFor(TheParentPersistentKey As String) As IEnumerable(Of StoreNode)
            Dim FindNodes As IList(Of StoreNode) = Nothing
            If MyStoreNodesBySeekingPersistentKey.TryGetValue(TheParentPersistentKey, FindNodes) Then
                Return FindNodes
            Else
                Return New StoreNode() {}
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing for an unknown id, including the empty Guid that stands for no parent.
        ''' </summary>
        Private Function GetStoreNode(TheId As Guid) As StoreNode
            Dim FindNode As StoreNode = Nothing
            If MyStoreNodes.TryGetValue(TheId, FindNode) Then
                Return FindNode
            Else
                Return Nothing
            End If
        End Function

#End Region

#Region "Change Detection and Change History"

#Region "Current Change Info"

        ''' <summary>
        ''' Handles the Changed event of every stored item. Under the lock it stamps the node's
        ''' ChangedVersion, saves the node if it is persistent, and raises ItemChanged_Synchronous.
        ''' After releasing the lock it queues a coalesced ItemChanged message. An item that is no
        ''' longer in the store is ignored.
        ''' </summary>
        Private Sub Item_Changed(TheSender As IStorable)
            'This HANDLER only updates the node in the store.
            'Changes were initiated by a user of this class.
            Dim TheNode As StoreNode = Nothing
            Dim ItemChanged_Synchronous_eventArgs As ItemChangedMessageArgs = Nothing
            SyncLock MyLock
                TheNode = GetStoreNodeFor(TheSender)
                If TheNode IsNot Nothing Then
                    ' Bumping ChangedVersion makes the next GetChanges send the full node, item
                    ' included, to readers.
                    TheNode.ChangedVersion = CurrentVersion
                    ' The item changed, save if persistent.
                    If TheNode.IsPersistent Then
                        SavePersistentItem(TheNode)
                    End If

                    'Trigger ItemChanged synchronously
                    ItemChanged_Synchronous_eventArgs = New ItemChangedMessageArgs(Me) With {.OldItem = TheSender, .NewItem = TheSender, .StoredType = TheNode.ItemType, .ParentPersistentKey = TheNode.ParentPersistentKey, .FromPropertyChange = True, .ObjectId = TheNode.Id, .ParentObjectId = TheNode.Parent, .Parent = GetStoreNode(TheNode.Parent)?.Item, .IsPersistent = TheNode.IsPersistent, .IsSeekingParent = TheNode.ParentPersistentKey IsNot Nothing AndAlso TheNode.Parent = Nothing}
                    ' Synchronous handlers run on the thread that raised Changed while the store
                    ' lock is held.
                    RaiseEvent ItemChanged_Synchronous(Me, ItemChanged_Synchronous_eventArgs)
                End If
            End SyncLock
            ' Queued after the lock is released. The queue method takes the lock again briefly to
            ' add the entry.
            If TheNode IsNot Nothing Then
                'Trigger ItemChanged a-synchronously
                Item_Changed_NotificationsQueue(New ItemChangedMessageArgs(Me) With {.OldItem = TheSender, .NewItem = TheSender, .StoredType = TheNode.ItemType, .ParentPersistentKey = TheNode.ParentPersistentKey, .FromPropertyChange = True, .ObjectId = TheNode.Id, .ChangeId = _ChangeId, .IsPersistent = TheNode.IsPersistent})
            End If
        End Sub

#End Region

#Region "Item Changed Event Call Optimization"

        ''' <summary>
        ''' Pending message arguments, keyed by object id, so each object has at most one waiting
        ''' message.
        ''' </summary>
        Private _ItemsChangedObjects As New Dictionary(Of Guid, ItemChangedMessageArgs)

        ''' <summary>
        ''' Object ids in arrival order. Each id appears at most once while its message is pending.
        ''' </summary>
        Private _ItemsChangedObjectIds As New Queue(Of Guid)

        ''' <summary>Wait handle to coordinate sending of notifications in batch mode.</summary>
        Private _ItemsChangedWait As New EventWaitHandle(False, EventResetMode.AutoReset)

        ''' <summary>Used to track if throttled logging is prohibited.</summary>
        Private _ItemsChangedLog As Boolean = True

        ''' <summary>
        ''' Once this many ids are waiting, notifications for objects not already pending are
        ''' dropped.
        ''' </summary>
        Private Shared ReadOnly MaximumItemsChangedQueue As Integer = 1000000

        ''' <summary>
        ''' The number of worker threads Item_Changed_NotificationsStart creates for each writable
        ''' store.
        ''' </summary>
        Private Shared ReadOnly ItemsChangedNotificationThreads As Integer = 2

        ''' <summary>
        ''' The workers are background threads, so they do not keep the process alive. They run for
        ''' the life of the process and block on _ItemsChangedWait while idle.
        ''' </summary>
        Private Sub Item_Changed_NotificationsStart()
            For i As Integer = 1 To ItemsChangedNotificationThreads
                Dim it As New Threading.Thread(AddressOf Item_Changed_NotificationsWork)
                it.IsBackground = True
                it.Start()
            Next
        End Sub

        ''' <summary>
        ''' Coalesces pending notifications per object under the store lock. Example: an item
        ''' changed A to B and then B to C before a worker ran produces one message with OldItem A
        ''' and NewItem C, kept at the first change's place in the queue.
        ''' </summary>
        Private Sub Item_Changed_NotificationsQueue(EA As ItemChangedMessageArgs)
            Using Context = UsingLockContext()
                Dim ExistingEA As ItemChangedMessageArgs = Nothing
                ' Only the stored arguments are replaced. The id is already in the queue, so it is
                ' not enqueued again and no extra wake-up is needed.
                If _ItemsChangedObjects.TryGetValue(EA.ObjectId, ExistingEA) Then
                    EA.OldItem = ExistingEA.OldItem
                    _ItemsChangedObjects(EA.ObjectId) = EA
                    Return
                End If
                ' New objects past the cap are dropped, so their change is never sent as a
                ' message. Synchronous handlers have already run by this point.
                If (_ItemsChangedObjectIds.Count >= MaximumItemsChangedQueue) Then
                    If _ItemsChangedLog Then
                        Try
                            _ItemsChangedLog = False
                            _Trace.Warning("Too many Item_Change notifications waiting (dropping some). (Waiting={waiting}, Maximum={maximum})", _ItemsChangedObjectIds.Count, MaximumItemsChangedQueue)
                        Finally
                            _ItemsChangedLog = True
                        End Try
                    End If
                Else
                    _ItemsChangedObjects(EA.ObjectId) = EA
                    _ItemsChangedObjectIds.Enqueue(EA.ObjectId)
                    ' Setting the auto-reset handle wakes one waiting worker, which then drains
                    ' the whole queue.
                    _ItemsChangedWait.Set()
                End If
            End Using
        End Sub

        ''' <summary>
        ''' Each worker sleeps on the wait handle, then loops until the queue is empty. It takes one
        ''' entry at a time under the lock and sends it outside the lock.
        ''' </summary>
        Private Sub Item_Changed_NotificationsWork()
            Dim EA As ItemChangedMessageArgs
            Dim timer As Stopwatch
            While True
                _ItemsChangedWait.WaitOne()

                While True
                    Using Context = UsingLockContext()
                        If _ItemsChangedObjectIds.Count > 0 Then
                            ' The id and its arguments are removed together under the lock. A
                            ' change for the same object that arrives after this starts a new
                            ' entry rather than merging into the message being sent.
                            Dim ObjId As Guid = _ItemsChangedObjectIds.Dequeue
                            EA = _ItemsChangedObjects(ObjId)
                            _ItemsChangedObjects.Remove(ObjId)
                        Else
                            EA = Nothing
                        End If
                    End Using

                    If EA Is Nothing Then Exit While

                    timer = Stopwatch.StartNew

                    ' Sent outside the lock. With two workers, a newer message for an object can
                    ' be in flight while an older one is still with its handlers, so handlers
                    ' cannot assume per-object ordering.
                    Message_ItemChanged.SendMessage(EA)

                    If timer.Elapsed > MaximumEventCallTimeWarning AndAlso _ItemsChangedLog Then
                        Try
                            _ItemsChangedLog = False
                            _Trace.Warning("Event ItemChanged took too long ({elapsed}) on '{storedType}'.", timer.Elapsed, EA.StoredType)
                        Finally
                            _ItemsChangedLog = True
                        End Try
                    End If

                    timer.Stop()
                End While
            End While
        End Sub

        ''' <summary>
        ''' Used when applying a change set to a read-only store. It copies the source node's
        ''' versions, links and flags onto the existing node, swaps the item when the full item
        ''' changed, and queues a change record for ApplyChanges to send once the lock is released.
        ''' </summary>
        Private Sub UpdateNodeInStore(TheExistingNode As StoreNode, TheNewNode As StoreNode, OnlyMetadata As Boolean, UpdateEventQueue As Queue(Of ItemChangedMessageArgs))
            ' The old metadata version is kept so the grouped message in ApplyChanges can report
            ' the span from the oldest change to the newest.
            Dim OldMetadataVersion As ULong = TheExistingNode.ChangedMetadataVersion

            'Set simple metadata
            TheExistingNode.ChangedMetadataVersion = TheNewNode.ChangedMetadataVersion
            TheExistingNode.ChangedVersion = TheNewNode.ChangedVersion
            TheExistingNode.Children = TheNewNode.Children
            TheExistingNode.DeletedVersion = TheNewNode.DeletedVersion
            ' Id is copied as well; both nodes were matched by the same id, so it stays the same.
            TheExistingNode.Id = TheNewNode.Id
            TheExistingNode.IsPersistent = TheNewNode.IsPersistent

            ' Handle items and event handlers
            Dim OldItem As IStorable = TheExistingNode.Item
            Dim NewItem As IStorable
            If Not OnlyMetadata Then
                ' The item index is keyed by object identity, so the old item's entry must be
                ' removed before the new object is added under the same node.
                MyStoreNodesByItem.Remove(TheExistingNode.Item)

                'Update internal data structures so we can update event handlers
                RemoveHandler TheExistingNode.Item.Changed, AddressOf Item_Changed
                AddHandler TheNewNode.Item.Changed, AddressOf Item_Changed

                'Update item
                TheExistingNode.Item = TheNewNode.Item
                NewItem = TheNewNode.Item

                MyStoreNodesByItem.Add(TheExistingNode.Item, TheExistingNode)
            Else
                ' Metadata-only change sets carry no item, so the existing item stays in place and
                ' is reported as both old and new.
                NewItem = OldItem
            End If

            'Update parent info
            TheExistingNode.Parent = TheNewNode.Parent
            ' Parent links come straight from the source, and the matching parent's Children list
            ' arrives in its own node record in the same set.
            TheExistingNode.ParentPersistentKey = TheNewNode.ParentPersistentKey

            ' StoreNodeId is what ApplyChanges groups by. The metadata versions carry the before
            ' and after values for the grouped message.
            UpdateEventQueue.Enqueue(New ItemChangedMessageArgs(Me) With {.StoreNodeId = TheExistingNode.Id, .OldItem = OldItem, .NewItem = NewItem, .StoredType = TheNewNode.ItemType, .OldMetadataVersion = OldMetadataVersion, .NewMetadataVersion = TheNewNode.ChangedMetadataVersion, .OnlyMetadataChanged = OnlyMetadata})
        End Sub

        ''' <summary>
        ''' Picks one action by comparing the incoming versions with this reader's CurrentVersion,
        ''' which is the LastVersion of the previous set. Example: at reader version 5, a node with
        ''' DeletedVersion 6 is removed, else one with ChangedVersion 6 is added or replaced, else
        ''' one with only ChangedMetadataVersion 6 gets a metadata update.
        ''' </summary>
        Private Sub ApplyChangeToStore(TheNode As StoreNode, TheChangeInfo As ChangeInfo, UpdateEventQueue As Queue(Of ItemChangedMessageArgs))
            ' Deletion is checked first, because a removed node reported by GetChanges also
            ' carries older change versions.
            If TheNode.DeletedVersion.HasValue AndAlso TheNode.DeletedVersion.Value > CurrentVersion Then
                'Item was removed. Check if it exists
                Dim FoundNode As StoreNode = GetStoreNode(TheNode.Id)
                If FoundNode IsNot Nothing Then
                    'Item was found, remove the item.
                    'Remove without cascade. We'll usually get notice of children being removed in this change set.
                    RemoveFromStore(FoundNode, False, False)
                    ' A reader removes only the node itself; children of the removed node are
                    ' expected as their own records in the same set.
                    If TraceChanges Then
                        _Trace.Information("'{itemType}' removed.", FoundNode.ItemType)
                    End If
                Else
                    'Item was not found, ignore remove.
                    _Trace.Warning("Cannot apply delete on node. Node not in store. (NodeId={nodeId})", TheNode.Id)
                End If
                ' Counted even when the node was already gone, so the statistics reflect the
                ' change set rather than the effect.
                TheChangeInfo.Removed += 1
            ElseIf TheNode.ChangedVersion > CurrentVersion Then
                'Item is changed or added
                Dim FoundNode As StoreNode = GetStoreNode(TheNode.Id)
                If FoundNode Is Nothing Then
                    ' False keeps the source's versions on the new node.
                    AddToStore(TheNode, False)
                    TheChangeInfo.Added += 1
                    If TraceChanges Then
                        _Trace.Information("'{itemType}' added.", TheNode.ItemType)
                    End If
                Else
                    UpdateNodeInStore(FoundNode, TheNode, False, UpdateEventQueue)
                    TheChangeInfo.Updated += 1
                    If TraceChanges Then
                        _Trace.Information("'{itemType}' updated.", FoundNode.ItemType)
                    End If
                End If
            ElseIf TheNode.ChangedMetadataVersion > CurrentVersion Then
                ' Item's parent or children have changed
                Dim FoundNode As StoreNode = GetStoreNode(TheNode.Id)
                If FoundNode IsNot Nothing Then
                    'Update just metadata (not internal item references)
                    UpdateNodeInStore(FoundNode, TheNode, True, UpdateEventQueue)
                    TheChangeInfo.MetadataUpdated += 1
                    If TraceChanges Then
                        _Trace.Information("'{itemType}' updated.", FoundNode.ItemType)
                    End If
                Else
                    _Trace.Warning("Cannot update existing node's metadata in store. Existing item not found. (NodeId={nodeId})", TheNode.Id)
                End If
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Links two items already in the store under the lock. A child that was seeking a key
        ''' stops seeking, and a persistent child takes the parent's persistent key and is saved, so
        ''' a reload re-attaches it. The writable flag is not checked here.
        ''' </summary>
        Public Sub Link(TheParent As IStorable, TheChild As IStorable)
            SyncLock MyLock
                Dim ParentNode As StoreNode = GetStoreNodeFor(TheParent)
                If ParentNode Is Nothing Then Throw New InvalidOperationException("Cannot link parent and child. Parent node not in store.")

                Dim ChildNode As StoreNode = GetStoreNodeFor(TheChild)
                If ChildNode Is Nothing Then Throw New InvalidOperationException("Cannot link parent and child. Child node not in store.")

                ' Re-linking is refused: a child must be detached from its current parent before
                ' it can be linked to another one.
                If ChildNode.Parent <> Nothing Then Throw New InvalidOperationException("Cannot link parent and child. Child already has a parent.")
                If ChildNode.Parent = ParentNode.Id Then
                    'Already linked, done.
                    Return
                End If
                ' VB compares Nothing equal to "", so this also refuses a parent that has no
                ' persistent key at all.
                If ChildNode.IsPersistent AndAlso ParentNode.PersistentKey = "" Then
                    Throw New InvalidOperationException("Cannot link parent and child. Child is persistent, and parent has no persistent key.")
                End If

                ' A child still seeking a parent key stops seeking, as it now has its parent.
                If ChildNode.ParentPersistentKey IsNot Nothing Then RemoveFromSeekingPersistentKey(ChildNode)
                ' The child gets a new metadata version so readers receive the new link, and the
                ' parent gets one inside AddToParent.
                ChildNode.Parent = ParentNode.Id
                ChildNode.ChangedMetadataVersion = CurrentVersion
                AddToParent(ParentNode, ChildNode.Id)

                ' We persist changes to persistent items so that other objects can read them.
                If ChildNode.IsPersistent Then
                    ' Storing the parent's key on the child is what lets the saved copy re-attach
                    ' by key when the store is reloaded.
                    ChildNode.ParentPersistentKey = ParentNode.PersistentKey
                    SavePersistentItem(ChildNode)
                End If

                ' Only the synchronous event is raised, flagged with IsLink, and no ItemChanged
                ' message is queued for the link.
                RaiseEvent ItemChanged_Synchronous(Me, New ItemChangedMessageArgs(Me) With {.OldItem = TheChild, .NewItem = TheChild, .StoredType = ChildNode.ItemType, .ParentPersistentKey = ChildNode.ParentPersistentKey, .FromPropertyChange = True, .ObjectId = ChildNode.Id, .IsLink = True, .ParentObjectId = ChildNode.Parent, .Parent = ParentNode.Item, .IsPersistent = ChildNode.IsPersistent, .IsSeekingParent = ChildNode.ParentPersistentKey IsNot Nothing AndAlso ChildNode.Parent = Nothing})
            End SyncLock
        End Sub

#End Region

#Region "Add"

        ''' <summary>
        ''' Callers run this under the lock before adding, so a duplicate persistent key throws
        ''' before the store changes. Items that are not IPersistentStorableParent pass without a
        ''' check.
        ''' </summary>
        Private Sub CheckPersistentKey(TheStorable As IStorable)
            If TypeOf TheStorable Is IPersistentStorableParent Then
                Dim PersistentKey As String = TryCast(TheStorable, IPersistentStorableParent).GetPersistentKey
                If MyStoreNodesByPersistentKey.ContainsKey(PersistentKey) Then
                    Throw New InvalidOperationException("Cannot add persistent storable to store. Duplicate persistent key.")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Adds a new item and makes it the parent of a child already in the store that has no
        ''' parent. The new parent is added first, still without children, and the child is then
        ''' moved under it.
        ''' </summary>
        Public Sub AddAsParent(Of T As IStorable)(TheStorable As T, TheChildStorable As IStorable)
            If Not IsWritable Then Throw New InvalidOperationException("Cannot add to store, not writable.")

            SyncLock MyLock
                ' The key and the child checks both run before anything is added, so a refusal
                ' leaves the store unchanged.
                CheckPersistentKey(TheStorable)

                Dim ChildNode As StoreNode = GetStoreNodeFor(TheChildStorable)
                If ChildNode Is Nothing Then Throw New InvalidOperationException("Cannot add as parent of a child. Child node not in store.")
                If ChildNode.Parent <> Nothing Then Throw New InvalidOperationException("Cannot add as parent of a child. Child already has a parent.")

                'Create the parent node
                Dim ParentNode As New StoreNode With {
                    .Id = Guid.NewGuid(),
                    .Item = TheStorable,
                    .ItemType = TheStorable.GetType
                }
                ' At this point the new parent has no children, so its ItemAdded event does not
                ' include the child.
                AddToStore(Of T)(ParentNode)

                ' Take the child node from the child and give it to the parent.
                ChildNode.Parent = ParentNode.Id
                ' Only the child's metadata version changes here. Persistent children are not
                ' saved by this path.
                ChildNode.ChangedMetadataVersion = CurrentVersion
                AddToParent(ParentNode, ChildNode.Id)
            End SyncLock
        End Sub

        ''' <summary>Add a storable item AND generate a unique ID for it.</summary>
        Public Sub Add(TheStorable As IStorable)
            ' Writability is checked before the lock is taken.
            If Not IsWritable Then Throw New InvalidOperationException("Cannot add to store, not writable.")

            ' The node is built outside the lock. It is only published by AddToStore, under the
            ' lock.
            Dim TheNewNode As New StoreNode With {
                .Id = Guid.NewGuid(),
                .Item = TheStorable,
                .ItemType = TheStorable.GetType
            }

            SyncLock MyLock
                CheckPersistentKey(TheStorable)
                AddToStore(TheNewNode, True)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Behaves the same as the non-generic Add; T only selects the overload.
        ''' </summary>
        Public Sub Add(Of T As IStorable)(TheStorable As T)
            If Not IsWritable Then Throw New InvalidOperationException("Cannot add to store, not writable.")

            Dim TheNewNode As New StoreNode With {
                .Id = Guid.NewGuid(),
                .Item = TheStorable,
                .ItemType = TheStorable.GetType
            }

            SyncLock MyLock
                CheckPersistentKey(TheStorable)
                AddToStore(Of T)(TheNewNode)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Adds the item as a child of a parent object already in the store. The node is created
        ''' with Parent set, so AddToStore's persistent-key step leaves that link in place.
        ''' </summary>
        Public Sub Add(TheStorable As IStorable, TheParent As IStorable)
            If Not IsWritable Then Throw New InvalidOperationException("Cannot add to store, not writable.")

            SyncLock MyLock
                CheckPersistentKey(TheStorable)

                Dim ParentNode As StoreNode = GetStoreNodeFor(TheParent)
                If ParentNode Is Nothing Then Throw New InvalidOperationException("Cannot add to store associated with a parent. Parent not in store.")

                'Create the node, add with auto version
                Dim TheNewNode As New StoreNode With {
                    .Id = Guid.NewGuid(),
                    .Item = TheStorable,
                    .Parent = ParentNode.Id,
                    .ItemType = TheStorable.GetType
                }
                AddToStore(TheNewNode, True)
                ' The parent gains the child id only after AddToStore has raised ItemAdded, so
                ' synchronous handlers see the child's parent id but do not yet find the child in
                ' the parent's Children.
                AddToParent(ParentNode, TheNewNode.Id)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Same as the previous overload, reached through AddToStore(Of T).
        ''' </summary>
        Public Sub Add(Of T As IStorable)(TheStorable As T, TheParent As IStorable)
            If Not IsWritable Then Throw New InvalidOperationException("Cannot add to store, not writable.")

            SyncLock MyLock
                CheckPersistentKey(TheStorable)

                Dim ParentNode As StoreNode = GetStoreNodeFor(TheParent)
                If ParentNode Is Nothing Then Throw New InvalidOperationException("Cannot add to store associated with a parent. Parent not in store.")

                'Create the node, add with auto version
                Dim TheNewNode As New StoreNode With {
                    .Id = Guid.NewGuid(),
                    .Item = TheStorable,
                    .Parent = ParentNode.Id,
                    .ItemType = TheStorable.GetType
                }
                AddToStore(Of T)(TheNewNode)
                AddToParent(ParentNode, TheNewNode.Id)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Adds a persistent item, optionally tied to a parent by that parent's persistent key. The
        ''' parent must already be in the store, so the child attaches at once through the key
        ''' index. The node is saved after it is added.
        ''' </summary>
        Public Sub AddPersistent(TheStorable As IStorable, Optional TheParentStorable As IPersistentStorableParent = Nothing, Optional IfParentNotFoundExpiresAfter As TimeSpan? = Nothing)
            If Not IsWritable Then Throw New InvalidOperationException("Cannot add to store, not writable.")

            SyncLock MyLock
                CheckPersistentKey(TheStorable)

                If TheParentStorable IsNot Nothing AndAlso GetStoreNodeFor(TheParentStorable) Is Nothing Then Throw New InvalidOperationException("Cannot add to store persistent item associated with parent. Parent not in store.")

                'Create the node, add with auto version
                Dim TheNewNode As New StoreNode With {
                    .Id = Guid.NewGuid(),
                    .Item = TheStorable,
                    .ItemType = TheStorable.GetType,
                    .IsPersistent = True,
                    .PersistentExpiration = IfParentNotFoundExpiresAfter
                }
                ' Only the key is stored. The actual link is made by AddToStore's key lookup,
                ' which also lets a reload rebuild it.
                If TheParentStorable IsNot Nothing Then TheNewNode.ParentPersistentKey = TheParentStorable.GetPersistentKey
                AddToStore(TheNewNode, True)
                ' Saved while the lock is still held, so the clone that is saved matches the node
                ' as it was added.
                SavePersistentItem(TheNewNode)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Unlike the overload above, the parent does not need to exist. When no node holds the
        ''' key, the item seeks it and can expire after IfParentNotFoundExpiresAfter once it has
        ''' been attached and then lost its parent.
        ''' </summary>
        Public Sub AddPersistent(TheStorable As IStorable, TheParentStorablePersistentKey As String, Optional IfParentNotFoundExpiresAfter As TimeSpan? = Nothing)
            If Not IsWritable Then Throw New InvalidOperationException("Cannot add to store, not writable.")

            SyncLock MyLock
                CheckPersistentKey(TheStorable)

                'Create the node, add with auto version
                Dim TheNewNode As New StoreNode With {
                    .Id = Guid.NewGuid(),
                    .Item = TheStorable,
                    .ItemType = TheStorable.GetType,
                    .ParentPersistentKey = TheParentStorablePersistentKey,
                    .IsPersistent = True,
                    .PersistentExpiration = IfParentNotFoundExpiresAfter
                }
                AddToStore(TheNewNode, True)
                SavePersistentItem(TheNewNode)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Generic form of the parent-object overload, with the same checks and save.
        ''' </summary>
        Public Sub AddPersistent(Of T As IStorable)(TheStorable As T, Optional TheParentStorable As IPersistentStorableParent = Nothing, Optional IfParentNotFoundExpiresAfter As TimeSpan? = Nothing)
            If Not IsWritable Then Throw New InvalidOperationException("Cannot add to store, not writable.")

            SyncLock MyLock
                CheckPersistentKey(TheStorable)

                If TheParentStorable IsNot Nothing AndAlso GetStoreNodeFor(TheParentStorable) Is Nothing Then Throw New InvalidOperationException("Cannot add to store persistent item associated with parent. Parent not in store.")

                'Create the node, add with auto version
                Dim TheNewNode As New StoreNode With {
                    .Id = Guid.NewGuid(),
                    .Item = TheStorable,
                    .ItemType = TheStorable.GetType,
                    .IsPersistent = True,
                    .PersistentExpiration = IfParentNotFoundExpiresAfter
                }
                If TheParentStorable IsNot Nothing Then TheNewNode.ParentPersistentKey = TheParentStorable.GetPersistentKey
                AddToStore(Of T)(TheNewNode)
                SavePersistentItem(TheNewNode)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Replaces every top-level object of T, including objects of derived classes found through
        ''' the type store, with the given one. The lock is held throughout, so other threads never
        ''' see the gap between the removals and the add. Passing Nothing just clears.
        ''' </summary>
        Public Sub SetObject(Of T As IStorable)(TheStorable As T)
            Using Context = UsingLockContext()
                For Each OldStorable In GetObjects(Of T)(False)
                    ' Removes non-persistent children along with each old object and detaches
                    ' persistent ones.
                    Remove(OldStorable, True, False)
                Next
                If TheStorable Is Nothing Then Return
                Add(Of T)(TheStorable)
            End Using
        End Sub

        ''' <summary>
        ''' Like SetObject above, but replaces only T objects that are children of TheParent, then
        ''' adds the new one under that parent.
        ''' </summary>
        Public Sub SetObject(Of T As IStorable)(TheStorable As T, TheParent As IStorable)
            Using Context = UsingLockContext()
                For Each OldStorable In GetObjects(Of T)(TheParent)
                    Remove(OldStorable, True, False)
                Next
                If TheStorable Is Nothing Then Return
                Add(Of T)(TheStorable, TheParent)
            End Using
        End Sub

        ''' <summary>
        ''' Replaces T objects, either top-level or under the given persistent parent, with a new
        ''' persistent item. Example: if the old item was a persistent parent with key K, its
        ''' persistent children start seeking K, and a new item with key K re-attaches them in
        ''' AddToStore.
        ''' </summary>
        Public Sub SetPersistent(Of T As IStorable)(TheStorable As T, Optional TheParentStorable As IPersistentStorableParent = Nothing, Optional IfParentNotFoundExpiresAfter As TimeSpan? = Nothing)
            Using Context = UsingLockContext()
                ' Old persistent items are removed too, and RemoveFromStore deletes their stored
                ' copies.
                For Each OldStorable In If(TheParentStorable Is Nothing, GetObjects(Of T)(False), GetObjects(Of T)(TheParentStorable))
                    Remove(OldStorable, True, False)
                Next
                If TheStorable Is Nothing Then Return
                If TheParentStorable Is Nothing Then
                    AddPersistent(Of T)(TheStorable, Nothing, IfParentNotFoundExpiresAfter)
                Else
                    AddPersistent(Of T)(TheStorable, TheParentStorable, IfParentNotFoundExpiresAfter)
                End If
            End Using
        End Sub

#End Region

#Region "Get"

        ''' <summary>
        ''' Throws unless exactly one top-level object of T exists, or exactly one among all objects
        ''' of T when IncludeWithParents is set. The message includes the count found.
        ''' </summary>
        Public Function GetSingleObject(Of T As IStorable)(Optional IncludeWithParents As Boolean = False) As T
            Dim FoundObjects As IList(Of T) = GetObjects(Of T)(IncludeWithParents)
            If FoundObjects.Count = 1 Then
                Return FoundObjects(0)
            Else
                Throw New InvalidOperationException($"Cannot get single object of type '{GetType(T)}' from store. {FoundObjects.Count} objects found.")
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing, the default of T, when none exists. When several exist, which one comes
        ''' first follows the type store's set order, which is not defined.
        ''' </summary>
        Public Function GetFirstObject(Of T As IStorable)(Optional IncludeWithParents As Boolean = False) As T
            Dim FoundObjects As IList(Of T) = GetObjects(Of T)(IncludeWithParents)
            If FoundObjects.Count >= 1 Then
                Return FoundObjects(0)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>Return a list of all items of the specified type.</summary>
        Public Function GetObjects(Of T As IStorable)(Optional IncludeWithParents As Boolean = False) As IList(Of T)
            Dim TheNodeIds As ICollection(Of Guid) = Nothing
            SyncLock MyLock
                ' Keys are classes from each item's base-type chain, so an interface type for T
                ' finds no entry and yields an empty list.
                If MyTypeStore.TryGetValue(GetType(T), TheNodeIds) Then
                    Dim TheReturn As New List(Of T)(TheNodeIds.Count)
                    For Each NodeId In TheNodeIds
                        ' Every id in a type set has a node in MyStoreNodes, so the indexer is
                        ' used directly.
                        Dim Node As StoreNode = MyStoreNodes(NodeId)

                        'If item was deleted, don't return it in results.
                        If Node.DeletedVersion.HasValue Then Continue For

                        'Don't return children unless requested.
                        If Node.Parent = Nothing OrElse IncludeWithParents Then
                            ' Members of T's set are T or a subclass of it, so the DirectCast
                            ' cannot fail.
                            TheReturn.Add(DirectCast(Node.Item, T))
                        End If
                    Next
                    Return TheReturn
                Else
                    ' A new empty list on every miss, so callers may modify the result.
                    Return New List(Of T)(0)
                End If
            End SyncLock
        End Function

        ''' <summary>Return a list of all items of the specified type.</summary>
        Public Function GetObjects(ObjectType As Type, Optional IncludeWithParents As Boolean = False) As IList(Of IStorable)
            Dim TheNodeIds As ICollection(Of Guid) = Nothing
            SyncLock MyLock
                ' Same lookup as the generic overload, but by a runtime Type and returning
                ' IStorable.
                If MyTypeStore.TryGetValue(ObjectType, TheNodeIds) Then
                    Dim TheReturn As New List(Of IStorable)(TheNodeIds.Count)
                    For Each NodeId In TheNodeIds
                        Dim Node As StoreNode = MyStoreNodes(NodeId)

                        'If item was deleted, don't return it in results.
                        If Node.DeletedVersion.HasValue Then Continue For

                        'Don't return children unless requested.
                        If Node.Parent = Nothing OrElse IncludeWithParents Then
                            TheReturn.Add(Node.Item)
                        End If
                    Next
                    Return TheReturn
                Else
                    Return New List(Of IStorable)(0)
                End If
            End SyncLock
        End Function

        ''' <summary>Return a list of all items.</summary>
        Public Function GetObjects(Optional IncludeWithParents As Boolean = False) As IEnumerable(Of IStorable)
            ' Returns a copied array, so later store changes do not affect the caller's result.
            SyncLock MyLock
                If IncludeWithParents Then
                    Return MyStoreNodes.Select(Function(SN) SN.Value.Item).ToArray()
                Else
                    Return MyStoreNodes.Where(Function(SN) SN.Value.Parent = Nothing).Select(Function(SN) SN.Value.Item).ToArray()
                End If
            End SyncLock
        End Function

        ''' <summary>
        ''' Throws unless the parent has exactly one child of T. A parent that is not in the store
        ''' throws from GetObjects.
        ''' </summary>
        Public Function GetSingleObject(Of T As IStorable)(TheParentStorable As IStorable) As T
            Dim FoundObjects As IList(Of T) = GetObjects(Of T)(TheParentStorable)
            If FoundObjects.Count = 1 Then
                Return FoundObjects(0)
            Else
                Throw New InvalidOperationException($"Cannot get single object of type '{GetType(T)}' with a parent of type '{TheParentStorable.GetType}' from store. {FoundObjects.Count} objects found.")
            End If
        End Function

        ''' <summary>
        ''' Returns Nothing when the parent has no child of T.
        ''' </summary>
        Public Function GetFirstObject(Of T As IStorable)(TheParentStorable As IStorable) As T
            Dim FoundObjects As IList(Of T) = GetObjects(Of T)(TheParentStorable)
            If FoundObjects.Count >= 1 Then
                Return FoundObjects(0)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Describes the children a lookup found: Unknown when none matched, Persistent or
        ''' NotPersistent when all matched children agree, Mixed otherwise.
        ''' </summary>
        Public Enum ResultPersistenceLevels
            Unknown = 0
            Persistent = 1
            NotPersistent = 2
            Mixed = 3
        End Enum

        ''' <summary>
        ''' Result is ByRef, so a handler can either change the list in place or hand back a
        ''' different list.
        ''' </summary>
        Public Delegate Sub Post_GetChildrenEventHandler(Sender As Store, ObjectType As Type, ParentStorablePersistentKey As IStorable, PersistenceLevels As ResultPersistenceLevels, ByRef Result As System.Collections.IList)

        ''' <summary>This is raised after the children are read, you will have an opportunity to modify the result.</summary>
        Public Event Post_GetChildren As Post_GetChildrenEventHandler

        ''' <summary>
        ''' Returns the children of T under the given parent and then raises Post_GetChildren
        ''' outside the lock. Throws if the parent is not in the store.
        ''' </summary>
        Public Function GetObjects(Of T As IStorable)(TheParentStorable As IStorable) As IList(Of T)
            Dim ResultPersistence As ResultPersistenceLevels = ResultPersistenceLevels.Unknown
            Dim Result As IList(Of T)
            SyncLock MyLock
                Dim TheParentNode As StoreNode = GetStoreNodeFor(TheParentStorable)
                If TheParentNode Is Nothing Then Throw New InvalidOperationException($"Cannot retrieve from store object of type '{GetType(T)}', associated with parent. Parent not in store.")
                ' No children means an empty result and a persistence level of Unknown.
                If TheParentNode.Children Is Nothing Then
                    Result = New List(Of T)(0)
                Else
                    Dim TheNodeIds As ICollection(Of Guid) = Nothing
                    ' Walks the whole type set and keeps nodes whose Parent is this parent,
                    ' instead of walking Children, so the cost follows the number of T items in
                    ' the store.
                    If MyTypeStore.TryGetValue(GetType(T), TheNodeIds) Then
                        Result = New List(Of T)(TheParentNode.Children.Count)
                        For Each NodeId In TheNodeIds
                            Dim Node As StoreNode = MyStoreNodes(NodeId)

                            'If item was deleted, don't return it in results.
                            If Node.DeletedVersion.HasValue Then Continue For

                            'Only return children of this parent.
                            If Node.Parent = TheParentNode.Id Then
                                ' Example: a first persistent child gives Persistent, a later
                                ' non-persistent one turns it into Mixed, and Mixed then stays.
                                If ResultPersistence = ResultPersistenceLevels.Unknown Then
                                    ResultPersistence = If(Node.IsPersistent, ResultPersistenceLevels.Persistent, ResultPersistenceLevels.NotPersistent)
                                Else
                                    If ResultPersistence = ResultPersistenceLevels.Persistent AndAlso Not Node.IsPersistent Then
                                        ResultPersistence = ResultPersistenceLevels.Mixed
                                    ElseIf ResultPersistence = ResultPersistenceLevels.NotPersistent AndAlso Node.IsPersistent Then
                                        ResultPersistence = ResultPersistenceLevels.Mixed
                                    End If
                                End If
                                Result.Add(DirectCast(Node.Item, T))
                            End If
                        Next
                    Else
                        Result = New List(Of T)(0)
                    End If
                End If
            End SyncLock

            ' The event gets a separate ByRef variable, so changes a handler makes inside the list
            ' show up in the returned list, but a list a handler substitutes is not what this
            ' overload returns.
            Dim EventResult As System.Collections.IList = DirectCast(Result, System.Collections.IList)
            RaiseEvent Post_GetChildren(Me, GetType(T), TheParentStorable, ResultPersistence, EventResult)

            Return Result
        End Function

        ''' <summary>
        ''' Untyped form of the child lookup, returning an ArrayList.
        ''' </summary>
        Public Function GetObjects(TheParentStorable As IStorable, TheObjectType As Type) As System.Collections.IList
            Dim ResultPersistence As ResultPersistenceLevels = ResultPersistenceLevels.Unknown
            Dim Result As System.Collections.IList
            SyncLock MyLock
                Dim TheParentNode As StoreNode = GetStoreNodeFor(TheParentStorable)
                If TheParentNode Is Nothing Then Throw New InvalidOperationException($"Cannot retrieve from store object of type '{TheObjectType}', associated with parent. Parent not in store.")
                If TheParentNode.Children Is Nothing Then
                    Result = New ArrayList(0)
                Else
                    Dim TheNodeIds As ICollection(Of Guid) = Nothing
                    If MyTypeStore.TryGetValue(TheObjectType, TheNodeIds) Then
                        Result = New ArrayList(TheParentNode.Children.Count)
                        For Each NodeId In TheNodeIds
                            Dim Node As StoreNode = MyStoreNodes(NodeId)

                            'If item was deleted, don't return it in results.
                            If Node.DeletedVersion.HasValue Then Continue For

                            'Only return children of this parent.
                            If Node.Parent = TheParentNode.Id Then
                                If ResultPersistence = ResultPersistenceLevels.Unknown Then
                                    ResultPersistence = If(Node.IsPersistent, ResultPersistenceLevels.Persistent, ResultPersistenceLevels.NotPersistent)
                                Else
                                    If ResultPersistence = ResultPersistenceLevels.Persistent AndAlso Not Node.IsPersistent Then
                                        ResultPersistence = ResultPersistenceLevels.Mixed
                                    ElseIf ResultPersistence = ResultPersistenceLevels.NotPersistent AndAlso Node.IsPersistent Then
                                        ResultPersistence = ResultPersistenceLevels.Mixed
                                    End If
                                End If
                                Result.Add(Node.Item)
                            End If
                        Next
                    Else
                        Result = New ArrayList(0)
                    End If
                End If
            End SyncLock

            ' Here Result itself is passed ByRef, so a handler that substitutes a different list
            ' changes what this overload returns.
            RaiseEvent Post_GetChildren(Me, TheObjectType, TheParentStorable, ResultPersistence, Result)

            Return Result
        End Function

        ''' <summary>Return a list of items of the specified type seeking the parent with the persistent key.</summary>
        Public Function GetObjects(Of T As IStorable)(ByVal TheParentStorablePersistentKey As String) As IList(Of T)

            ' Finds the node holding this persistent key to supply the event's parent item and
            ' persistence level.
            Dim ResultPersistence As ResultPersistenceLevels = ResultPersistenceLevels.Unknown
            Dim ParentItem As IStorable = Nothing
            Dim Result As IList(Of T) = Nothing

            SyncLock MyLock
                ' An unknown key leaves ParentItem as Nothing and the level as Unknown.
                Dim DirectParentNode As StoreNode = GetStoreNodeFor(TheParentStorablePersistentKey)
                If DirectParentNode IsNot Nothing Then
                    ParentItem = DirectParentNode.Item
                    If DirectParentNode.Children Is Nothing Then
                        Result = New List(Of T)(0)
                    Else
                        Dim TheNodeIds As ICollection(Of Guid) = Nothing
                        If MyTypeStore.TryGetValue(GetType(T), TheNodeIds) Then
                            Result = New List(Of T)(DirectParentNode.Children.Count)
                            For Each NodeId In TheNodeIds
                                Dim Node As StoreNode = MyStoreNodes(NodeId)

                                'If item was deleted, don't return it in results.
                                If Node.DeletedVersion.HasValue Then Continue For

                                'Only return children of this parent.
                                If Node.Parent = DirectParentNode.Id Then
                                    If ResultPersistence = ResultPersistenceLevels.Unknown Then
                                        ResultPersistence = If(Node.IsPersistent, ResultPersistenceLevels.Persistent, ResultPersistenceLevels.NotPersistent)
                                    Else
                                        If ResultPersistence = ResultPersistenceLevels.Persistent AndAlso Not Node.IsPersistent Then
                                            ResultPersistence = ResultPersistenceLevels.Mixed
                                        ElseIf ResultPersistence = ResultPersistenceLevels.NotPersistent AndAlso Node.IsPersistent Then
                                            ResultPersistence = ResultPersistenceLevels.Mixed
                                        End If
                                    End If
                                    Result.Add(DirectCast(Node.Item, T))
                                End If
                            Next
                        Else
                            Result = New List(Of T)(0)
                        End If
                    End If
                End If

                ' The returned list is the items of T still seeking this key, in the order they
                ' began seeking, and it is empty when none seek it.
                Result = GetStoreNodesSeekingParentFor(TheParentStorablePersistentKey).Select(Function(SN) SN.Item).OfType(Of T)().ToList
            End SyncLock

            Dim EventResult As System.Collections.IList = DirectCast(Result, System.Collections.IList)
            ' The event's parent item is the key holder's item, or Nothing when no node holds the
            ' key.
            RaiseEvent Post_GetChildren(Me, GetType(T), ParentItem, ResultPersistence, EventResult)
            Return Result

        End Function

#Region "Get Extra Info"

        ''' <summary>
        ''' Throws if the object is not in the store. Lookup is by object identity.
        ''' </summary>
        Public Function GetObjectId(TheStorable As IStorable) As Guid
            SyncLock MyLock
                Dim TheStoreNode As StoreNode = GetStoreNodeFor(TheStorable)
                If TheStoreNode Is Nothing Then Throw New InvalidOperationException($"Cannot retrieve from store object of type '{TheStorable.GetType.ToString}'. Object not in store.")

                Return TheStoreNode.Id
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns False and sets ObjectId to the empty Guid when the object is not in the store.
        ''' </summary>
        Public Function TryGetObjectId(TheStorable As IStorable, <Runtime.InteropServices.Out> ByRef ObjectId As Guid) As Boolean
            SyncLock MyLock
                Dim TheStoreNode As StoreNode = GetStoreNodeFor(TheStorable)
                If TheStoreNode Is Nothing Then
                    ObjectId = Nothing
                    Return False
                End If

                ObjectId = TheStoreNode.Id
                Return True
            End SyncLock
        End Function

#End Region

#Region "Get by ID"

        ''' <summary>Return a specific object by ID.</summary>
        Public Function GetObjectById(TheId As Guid) As IStorable
            ' Returns Nothing for an unknown id instead of throwing.
            SyncLock MyLock
                Dim TheNode As StoreNode = GetStoreNode(TheId)
                If TheNode Is Nothing Then Return Nothing

                Return TheNode.Item
            End SyncLock
        End Function

        ''' <summary>Return specific objects by ID.</summary>
        Public Function GetObjectsByIds(TheIds As IEnumerable(Of Guid)) As IStorable()
            ' The lock is re-entrant, so each GetObjectById call inside the query takes it again
            ' without blocking. Unknown ids are skipped, so the array can be shorter than the
            ' input.
            SyncLock MyLock
                Return (From Id In TheIds Select S = GetObjectById(Id) Where S IsNot Nothing).ToArray
            End SyncLock
        End Function

#End Region

#Region "Get Parent"

        ''' <summary>
        ''' Returns Nothing for a top-level item. Throws when the item is missing or its parent id
        ''' names no node.
        ''' </summary>
        Public Function GetParent(TheStorable As IStorable) As IStorable
            SyncLock MyLock
                Dim TheNode As StoreNode = GetStoreNodeFor(TheStorable)
                If TheNode Is Nothing Then Throw New InvalidOperationException($"Cannot retrieve parent for object. Object not in store.")
                If TheNode.Parent = Nothing Then Return Nothing

                Dim TheParent As StoreNode = GetStoreNode(TheNode.Parent)
                If TheParent Is Nothing Then Throw New InvalidOperationException($"Cannot retrieve parent for object. Parent not in store.")
                Return TheParent.Item
            End SyncLock
        End Function

        ''' <summary>
        ''' Returns the children in the order they were linked to the parent, as a copied array.
        ''' </summary>
        Public Function GetChildren(TheStorable As IStorable) As IEnumerable(Of IStorable)
            Dim TheParentNode As StoreNode
            Dim Children As List(Of IStorable)
            SyncLock MyLock
                TheParentNode = GetStoreNodeFor(TheStorable)
                If TheParentNode Is Nothing Then Throw New InvalidOperationException($"Cannot retrieve children for object. Object not in store.")

                Children = New List(Of IStorable)
                If TheParentNode.Children IsNot Nothing Then

                    For Each TheChildId As Guid In TheParentNode.Children

                        Dim ChildNode As StoreNode = GetStoreNode(TheChildId)
                        Children.Add(ChildNode.Item)

                    Next

                End If
                Return Children.ToArray
            End SyncLock
        End Function

        ''' <summary>
        ''' With Recursive set, climbs parents until one is a T. Example: for C under B under A,
        ''' asking for an A from C skips B and returns A. It returns Nothing at the top of the
        ''' chain. Without Recursive, a parent of another type throws InvalidCastException.
        ''' </summary>
        Public Function GetParent(Of T As IStorable)(TheStorable As IStorable, Optional Recursive As Boolean = False) As T
            Dim TheParent As IStorable = GetParent(TheStorable)
            If TheParent Is Nothing Then
                Return Nothing
            ElseIf TypeOf TheParent Is T Then
                Return DirectCast(TheParent, T)
            Else
                If Recursive Then
                    Return GetParent(Of T)(TheParent, True)
                Else
                    Throw New InvalidCastException("Cannot return parent of item in store. Incorrect type.")
                End If
            End If
        End Function

#End Region

#End Region

#Region "Exchange"

        ''' <summary>
        ''' Swaps the object held by an existing node for a new one of the same runtime type,
        ''' keeping the node's id, parent and children. If the persistent key changes, the key
        ''' index, the children's parent keys and any seekers are updated as well.
        ''' </summary>
        Public Sub Exchange(Of T As IStorable)(TheObjectInStore As T, TheNewObject As T, Optional AllowPersistentKeyChanges As Boolean = False)
            If Not IsWritable Then Throw New InvalidOperationException("Cannot exchange in store, not writable.")
            ' Compares runtime types, so a subclass instance cannot replace its base class
            ' instance.
            If TheObjectInStore.GetType IsNot TheNewObject.GetType Then Throw New Exception("Cannot exchange objects, not the same type.")

            Dim ItemChanged_Synchronous_eventArgs As ItemChangedMessageArgs = Nothing
            Dim TheStoreNode As StoreNode = Nothing
            SyncLock MyLock
                TheStoreNode = GetStoreNodeFor(TheObjectInStore)
                If TheStoreNode Is Nothing Then Throw New InvalidOperationException("Cannot exchange object. Object not in store.")

                ' Items that are not persistent parents count as having no key. Two such items
                ' therefore compare equal below and skip the key handling.
                Dim TheOldPersistent As IPersistentStorableParent = TryCast(TheObjectInStore, IPersistentStorableParent)
                Dim TheNewPersistent As IPersistentStorableParent = TryCast(TheNewObject, IPersistentStorableParent)
                Dim OldPersistentKey As String = If(TheOldPersistent Is Nothing, Nothing, TheOldPersistent.GetPersistentKey)
                Dim NewPersistentKey As String = If(TheNewPersistent Is Nothing, Nothing, TheNewPersistent.GetPersistentKey)

                ' A refused key change throws here, before anything in the store has changed.
                If OldPersistentKey <> NewPersistentKey Then

                    If Not AllowPersistentKeyChanges Then Throw New InvalidOperationException("Cannot exchange persistent storable. Persistent keys do not match.")

                    ' Confirm we don't have a collision of the NEW persistent key.
                    If MyStoreNodesByPersistentKey.ContainsKey(NewPersistentKey) Then Throw New InvalidOperationException("Cannot exchange persistent storable. New persistent key is already in use.")
                End If

                'This parent always remains the same
                MyStoreNodesByItem.Remove(TheStoreNode.Item)
                ' The indexer replaces rather than adds, so the new object takes over the node's
                ' slot in the identity index.
                MyStoreNodesByItem(TheNewObject) = TheStoreNode

                'Sever link to old item
                RemoveHandler TheStoreNode.Item.Changed, AddressOf Item_Changed

                'Link to new item
                AddHandler TheNewObject.Changed, AddressOf Item_Changed

                'Exchange item in store node
                TheStoreNode.Item = TheNewObject

                'Update version for change tracking
                TheStoreNode.ChangedVersion = CurrentVersion

                'Deal with child persistent parent only support exchange when key hasn't changed
                If OldPersistentKey <> NewPersistentKey Then

                    ' We don't have a collision and the persistent key has changed. Update store and child version.
                    TheStoreNode.ChangedMetadataVersion = CurrentVersion

                    'Change the key in the node.
                    TheStoreNode.PersistentKey = NewPersistentKey

                    'Replace the key in the persistent key index.
                    MyStoreNodesByPersistentKey.Remove(OldPersistentKey)
                    ' Add throws if the key is already present, but the collision check above has
                    ' already refused that case before any change was made.
                    MyStoreNodesByPersistentKey.Add(NewPersistentKey, TheStoreNode)

                    If TheStoreNode.Children IsNot Nothing Then
                        For Each ChildNodeId In TheStoreNode.Children
                            Dim ChildNode As StoreNode = GetStoreNode(ChildNodeId)
                            ' Update internal node data
                            ChildNode.ParentPersistentKey = NewPersistentKey
                            ChildNode.ChangedMetadataVersion = CurrentVersion
                            If ChildNode.IsPersistent Then SavePersistentItem(ChildNode)
                        Next
                    End If
                    If MyStoreNodesBySeekingPersistentKey.Count > 0 Then
                        Dim TheDirectParentsSeeking As IList(Of StoreNode) = Nothing
                        If MyStoreNodesBySeekingPersistentKey.TryGetValue(TheStoreNode.PersistentKey, TheDirectParentsSeeking) Then
                            'One or more children were seeking this parent key. Attach all children to this parent.
                            For Each TheChildToAttach In TheDirectParentsSeeking
                                ' Children that were seeking the new key are attached here. No
                                ' per-child events are raised for them on this path.
                                AddToParent(TheStoreNode, TheChildToAttach.Id)
                                TheChildToAttach.Parent = TheStoreNode.Id
                                TheChildToAttach.LastPersistentAttachToParent = Date.UtcNow
                                TheChildToAttach.ChangedMetadataVersion = CurrentVersion
                            Next
                            MyStoreNodesBySeekingPersistentKey.Remove(TheStoreNode.PersistentKey)
                        End If
                    End If
                End If

                ' Saves the node with its new item and key.
                If TheStoreNode.IsPersistent Then SavePersistentItem(TheStoreNode)

                ItemChanged_Synchronous_eventArgs = New ItemChangedMessageArgs(Me) With {.OldItem = TheObjectInStore, .NewItem = TheNewObject, .StoredType = TheStoreNode.ItemType, .ParentPersistentKey = TheStoreNode.ParentPersistentKey, .FromPropertyChange = True, .ObjectId = TheStoreNode.Id, .ParentObjectId = TheStoreNode.Parent, .IsPersistent = TheStoreNode.IsPersistent, .Parent = GetStoreNode(TheStoreNode.Parent)?.Item, .IsSeekingParent = TheStoreNode.ParentPersistentKey IsNot Nothing AndAlso TheStoreNode.Parent = Nothing}
                ' Raised under the lock with both the old and the new object.
                RaiseEvent ItemChanged_Synchronous(Me, ItemChanged_Synchronous_eventArgs)
            End SyncLock
            If TheStoreNode IsNot Nothing Then
                Dim tempChangeId As Guid? = _ChangeId
                ' ChangeId is read after the lock has been released, and the message is coalesced
                ' with any pending change for the same object.
                Item_Changed_NotificationsQueue(New ItemChangedMessageArgs(Me) With {.OldItem = TheObjectInStore, .NewItem = TheNewObject, .StoredType = TheStoreNode.ItemType, .ParentPersistentKey = TheStoreNode.ParentPersistentKey, .FromPropertyChange = True, .ObjectId = TheStoreNode.Id, .ChangeId = tempChangeId, .IsPersistent = TheStoreNode.IsPersistent})
            End If
        End Sub

#End Region

#Region "Remove"

        ''' <summary>
        ''' Returns False when the item is not in the store. By default non-persistent children are
        ''' removed along with it and persistent ones are detached to seek their key.
        ''' </summary>
        Public Function Remove(Of T As IStorable)(TheItem As T, Optional ShouldRemoveNonPersistentChildren As Boolean = True, Optional ShouldRemovePersistentChildren As Boolean = False) As Boolean
            If Not IsWritable Then Throw New InvalidOperationException("Cannot remove from store, not writable.")

            SyncLock MyLock

                Dim TheNode As StoreNode = GetStoreNodeFor(TheItem)
                If TheNode Is Nothing Then Return False

                RemoveFromStore(TheNode, ShouldRemoveNonPersistentChildren, ShouldRemovePersistentChildren)

                Return True
            End SyncLock
        End Function

        ''' <summary>
        ''' Holds the lock for the whole batch. The non-short-circuit Or makes sure Remove runs for
        ''' every item even after one has succeeded, and the result is True if any removal happened.
        ''' </summary>
        Public Function RemoveAll(Items As IEnumerable(Of IStorable), Optional ShouldRemoveNonPersistentChildren As Boolean = True, Optional ShouldRemovePersistentChildren As Boolean = False) As Boolean
            Dim AtLeastOne As Boolean = False
            Using Context = UsingLockContext()
                For Each TheItem In Items
                    AtLeastOne = AtLeastOne Or Remove(TheItem, ShouldRemoveNonPersistentChildren, ShouldRemovePersistentChildren)
                Next
            End Using
            Return AtLeastOne
        End Function

        ''' <summary>
        ''' Non-persistent items are always removed; persistent ones only when asked. Each item is
        ''' removed on its own turn, so ShouldRemoveChildren is False for every call. Without the
        ''' flag, persistent items stay and those whose parent was cleared go back to seeking.
        ''' </summary>
        Public Sub Clear(Optional ShouldRemovePersistentItems As Boolean = False)
            If Not IsWritable Then Throw New InvalidOperationException("Cannot clear store, not writable.")

            SyncLock MyLock
                For Each SN In MyStoreNodes.ToArray()
                    If SN.Value.IsPersistent Then
                        If ShouldRemovePersistentItems Then RemoveFromStore(SN.Value, False, ShouldRemovePersistentItems)
                    Else
                        RemoveFromStore(SN.Value, False, ShouldRemovePersistentItems)
                    End If
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Compares by object identity, so an equal but different object reports False. Nothing
        ''' reports False without taking the lock.
        ''' </summary>
        Public Function IsInStore(TheItem As IStorable) As Boolean
            If TheItem Is Nothing Then Return False
            SyncLock MyLock
                Return MyStoreNodesByItem.ContainsKey(TheItem)
            End SyncLock
        End Function

#End Region

#Region "Persistent Key Handling"

        ''' <summary>
        ''' Re-reads the item's persistent key and re-indexes the node when it has changed, updating
        ''' the children's parent key and attaching nodes that were seeking the new key. Does
        ''' nothing if the item is not in the store or its key is unchanged.
        ''' </summary>
        Public Sub UpdatePersistentKey(TheItem As IPersistentStorableParent)
            If Not IsWritable Then Throw New InvalidOperationException("Cannot update persistent key, not writable.")

            SyncLock MyLock

                Dim TheStoreNode As StoreNode = GetStoreNodeFor(TheItem)
                If TheStoreNode Is Nothing Then Return
                Dim NewPersistentKey As String = TheItem.GetPersistentKey
                If TheStoreNode.PersistentKey = NewPersistentKey Then Return

                ' Refused before anything changes, so a collision leaves the old key in place.
                If MyStoreNodesByPersistentKey.ContainsKey(NewPersistentKey) Then Throw New InvalidOperationException("Cannot update storable's persistent key. Duplicate persistent key already exists.")

                'Remove old key from store
                MyStoreNodesByPersistentKey.Remove(TheStoreNode.PersistentKey)

                TheStoreNode.PersistentKey = NewPersistentKey
                ' A new metadata version lets GetChanges report the new key to readers.
                TheStoreNode.ChangedMetadataVersion = CurrentVersion

                'Add new key to store
                MyStoreNodesByPersistentKey.Add(NewPersistentKey, TheStoreNode)

                If TheStoreNode.Children IsNot Nothing Then
                    For Each ChildNodeId In TheStoreNode.Children
                        Dim ChildNode As StoreNode = GetStoreNode(ChildNodeId)
                        ' Only persistent children take the new key and are saved. Non-persistent
                        ' children keep their previous ParentPersistentKey.
                        If ChildNode IsNot Nothing AndAlso ChildNode.IsPersistent Then
                            ' Update internal node data
                            ChildNode.ParentPersistentKey = TheStoreNode.PersistentKey
                            ChildNode.ChangedMetadataVersion = CurrentVersion
                            SavePersistentItem(ChildNode)
                        End If
                    Next
                End If

                If MyStoreNodesBySeekingPersistentKey.Count > 0 Then
                    Dim TheDirectParentsSeeking As IList(Of StoreNode) = Nothing
                    If MyStoreNodesBySeekingPersistentKey.TryGetValue(TheStoreNode.PersistentKey, TheDirectParentsSeeking) Then
                        'One or more children were seeking this parent key. Attach all children to this parent.
                        For Each TheChildToAttach In TheDirectParentsSeeking
                            AddToParent(TheStoreNode, TheChildToAttach.Id)
                            TheChildToAttach.Parent = TheStoreNode.Id
                            TheChildToAttach.ChangedMetadataVersion = CurrentVersion
                            ' Each child that was seeking the new key is attached and reported
                            ' synchronously with FromPropertyChange False.
                            RaiseEvent ItemChanged_Synchronous(Me, New ItemChangedMessageArgs(Me) With {.OldItem = TheChildToAttach.Item, .NewItem = TheChildToAttach.Item, .StoredType = TheChildToAttach.ItemType, .ParentPersistentKey = TheChildToAttach.ParentPersistentKey, .FromPropertyChange = False, .ObjectId = TheChildToAttach.Id, .ParentObjectId = TheChildToAttach.Parent, .Parent = TheStoreNode.Item, .IsPersistent = TheChildToAttach.IsPersistent, .IsSeekingParent = TheChildToAttach.ParentPersistentKey IsNot Nothing AndAlso TheChildToAttach.Parent = Nothing})
                        Next
                        MyStoreNodesBySeekingPersistentKey.Remove(TheStoreNode.PersistentKey)
                    End If
                End If

                ' Saved last, so the stored parent carries its new key.
                If TheStoreNode.IsPersistent Then SavePersistentItem(TheStoreNode)
            End SyncLock
        End Sub

        ''' <summary>Remove all items with CHILD-seeking-by-persistent-key matching TheKey value. (Should call this when you KNOW the parent isn't coming back.)</summary>
        ''' <param name="TheKey">Persistent key used in child's ParentPersistentKey.</param>
        Public Sub RemoveUnlinkedPersistentChildren(TheKey As String)
            ' Removes every item still seeking the given key, together with all of its children,
            ' persistent ones included, and deletes their stored copies.
            If Not IsWritable Then Throw New InvalidOperationException("Cannot remove from store, not writable.")

            SyncLock MyLock

                Dim ChldNodes As IList(Of StoreNode) = Nothing
                If MyStoreNodesBySeekingPersistentKey.TryGetValue(TheKey, ChldNodes) Then
                    ' Iterates over a copy, because each removal takes the node out of this list.
                    For Each ChldNode In ChldNodes.ToArray()
                        RemoveFromStore(ChldNode, True, True)
                    Next
                End If
            End SyncLock
        End Sub

        ''' <summary>Return groups of items seeking a persistent parent, keyed by the parent persistent key.</summary>
        Public Function GetSeekingPersistentParent() As IEnumerable(Of IGrouping(Of String, IStorable))
            ' Each seeking list is grouped by its own key, which yields one group per parent key
            ' containing the waiting items.
            SyncLock MyLock
                Return MyStoreNodesBySeekingPersistentKey.SelectMany(Function(KV) KV.Value.GroupBy(Function(KV2) KV.Key, Function(KV2) KV2.Item).ToArray()).ToArray
            End SyncLock
        End Function

#End Region

        ''' <summary>
        ''' Returns Nothing for an item that is not in the store.
        ''' </summary>
        Public Function GetPersistencyInfo(Item As IStorable) As ItemPersistencyInfo
            SyncLock MyLock
                Dim TheStoreNode As StoreNode = Nothing
                If Not MyStoreNodesByItem.TryGetValue(Item, TheStoreNode) Then Return Nothing

                Dim Result As New ItemPersistencyInfo With {
                    .IsPersistent = TheStoreNode.IsPersistent
                }
                ' True only for a persistent node with no attached parent and a non-empty parent
                ' key; VB treats Nothing as "" here.
                Result.IsPersistentSeekingParent = TheStoreNode.IsPersistent AndAlso TheStoreNode.Parent = Nothing AndAlso TheStoreNode.ParentPersistentKey <> ""
                Result.ParentPersistentKey = TheStoreNode.ParentPersistentKey
                Result.PersistentExpiration = TheStoreNode.PersistentExpiration
                Result.ParentObjectId = If(TheStoreNode.Parent <> Nothing, TheStoreNode.Parent, Nothing)

                Return Result
            End SyncLock

        End Function

#Region "History Handling"

        ''' <summary>
        ''' Called through GetChangesReset. It drops the removal history and marks tracking as
        ''' suspended, so the next GetChanges sends everything with TrackingReset set.
        ''' </summary>
        Public Sub SuspendChangeTracking()
            SyncLock MyLock
                IsTrackingSuspendedValue = True
                'Can purge removes because the changes were consumed.
                MyRemovedNodes.Clear()
                OldestHistoricVersionValue = 0
            End SyncLock
        End Sub

        ''' <summary>Since some change tracking is kept in the store, there is a relatively high cost to retrieving the tracked changes.</summary>
        Public Function GetChanges(SinceVersion As ULong, Optional ForceWait As Boolean = False) As StoreChanges
            'To retrieve all data changes since we last checked:
            '1) Lock store.
            '2) Get all data changes since our last required update version.
            '3) Update to current version.

            If Not IsTrackingChanges Then Throw New InvalidOperationException("Cannot get changes for a store that is not tracking changes.")

            'Setup change tracking reset
            GetChangesReset.CallSoon(AddressOf SuspendChangeTracking)

            ' The timestamps are taken before the lock, so they mark when the request was made.
            Dim Result As New StoreChanges With {
                .Timestamp = Stopwatch.GetTimestamp,
                .TimestampFrequency = Stopwatch.Frequency,
                .TimeUtc = Date.UtcNow,
                .StoreInstanceId = InstanceId,
                .Changes = New List(Of StoreNode)
            }
            ' Without ForceWait, a busy store returns at once with no changes and LastVersion
            ' equal to SinceVersion, so the caller can retry from the same version.
            ' GetChangesReset has already been rescheduled above even in that case.
            If Not Monitor.TryEnter(MyLock, If(ForceWait, -1, 0)) Then
                Result.LastVersion = SinceVersion
                Return Result
            End If
            Try

                ' Example: if removals up to version 5 have been trimmed, a caller at version 4
                ' cannot learn about them and gets a full set, while a caller at version 5 can
                ' still be given an exact delta.
                Dim TrackingReset As Boolean = False
                ' Once removals after SinceVersion have been trimmed from the history, the reader
                ' can no longer be told of them all. The reader then gets every node with
                ' TrackingReset set and must purge first.
                If SinceVersion < OldestHistoricVersion Then
                    'The history no longer covers SinceVersion.
                    TrackingReset = True
                End If

                'Handle Removes
                If Not TrackingReset Then
                    For Each TheRemovedNode As RemovedStoreNode In MyRemovedNodes
                        ' A removed node is reported only if it was deleted after SinceVersion and
                        ' created at or before it. Example: at SinceVersion 5, a node created at 3
                        ' and deleted at 6 is reported, while one created and deleted at 6 was
                        ' never seen by the caller and is skipped.
                        If TheRemovedNode.Node.DeletedVersion.Value > SinceVersion AndAlso TheRemovedNode.Node.CreatedVersion <= SinceVersion Then
                            'Report what was there.
                            Dim Node As StoreNode = TheRemovedNode.Node.CloneMe(True)
                            Node.Item = Nothing
                            Result.Changes.Add(Node)
                        End If
                    Next
                End If

                ' Trims the removal history after it has been read, so the trimming affects later
                ' calls, not this one.
                While True

                    'Clean up old change queue items.
                    If MyRemovedNodes.Count > 0 Then
                        Dim OldestRemove As RemovedStoreNode = MyRemovedNodes.Peek
                        ' Ages are measured in local time from RemovedStoreNode.RemovedAt.
                        Dim TimeSpanSinceRemove As TimeSpan = Now - OldestRemove.RemovedAt

                        'Stop cleaning when the oldest removal is within the tracking length.
                        If OldestRemove.Node.DeletedVersion.Value <> OldestHistoricVersionValue AndAlso
                                Not TimeSpanSinceRemove < TimeSpan.Zero AndAlso
                                Not TimeSpanSinceRemove > RemovedHistoryTrackingLength Then
                            ' An entry is kept when it is recent and its version differs from the
                            ' last trimmed one. It is trimmed when older than a minute, when the
                            ' clock moved backwards, or when it shares the last trimmed version,
                            ' so all removals of one version leave together.
                            Exit While
                        End If

                        MyRemovedNodes.Dequeue()
                        ' Raising OldestHistoricVersion is what makes callers with older versions
                        ' receive a TrackingReset.
                        OldestHistoricVersionValue = OldestRemove.Node.DeletedVersion.Value
                    End If

                    If MyRemovedNodes.Count <= 0 Then
                        Exit While
                    End If
                End While

                For Each TheNode In MyStoreNodes

                    ' Sends full clones for changed nodes, and for every node when tracking was
                    ' suspended or reset.
                    If TheNode.Value.ChangedVersion > SinceVersion OrElse
                            IsTrackingSuspended OrElse
                            TrackingReset Then

                        'Add changes to output (or everything when tracking was suspended or reset)
                        Result.Changes.Add(TheNode.Value.CloneMe(True))
                    ElseIf TheNode.Value.ChangedMetadataVersion > SinceVersion Then

                        'Add metadata changes to output (for items that were not otherwise changed)
                        Dim MetadataNode As StoreNode = TheNode.Value.CloneMe(True)
                        ' Metadata-only records carry no item; readers keep their own item and
                        ' update only the links.
                        MetadataNode.Item = Nothing
                        Result.Changes.Add(MetadataNode)
                    End If
                Next

                ' Flags the caller a million versions before ULong overflow so it can call
                ' VersionReset in time.
                If CurrentVersion >= ULong.MaxValue - 1000000UL Then
                    Result.RequiresVersionReset = True
                End If

                Result.LastVersion = CurrentVersion
                ' Readers continue from LastVersion. Edits made after this point get the next
                ' number, so they are newer than anything the caller has already seen.
                If IsWritable Then CurrentVersionValue += 1UL

                Result.TrackingReset = If(IsTrackingSuspended, True, TrackingReset)
                ' Clearing the suspension means the next call is an ordinary delta, unless the
                ' reset timer suspends tracking again.
                IsTrackingSuspendedValue = False

                Return Result
            Finally
                Monitor.Exit(MyLock)
            End Try
        End Function

        ''' <summary>Gets all the current data changes, then restarts the data change version counter.</summary>
        Public Function VersionReset(SinceVersion As ULong) As StoreChanges
            ' Returns the final delta, then restamps every node and restarts the version counter,
            ' all under one lock so no edit can land in between.
            Dim LastChanges As StoreChanges
            ' Taking the lock first and then calling GetChanges with ForceWait relies on the lock
            ' being re-entrant on the same thread.
            If Not IsWritable Then Throw New InvalidOperationException("Cannot version reset on store, not writable.")

            SyncLock MyLock
                '1) Get all changes.
                LastChanges = GetChanges(SinceVersion, True)

                '2) Reset version back to some starting value
                CurrentVersionValue = 1UL
                ' Readers applying this set continue from LastVersion 1, and every node's
                ' versions are set to match.
                LastChanges.LastVersion = CurrentVersion

                '3) For all items in the store, reset ChangedVersion, ChangedMetadataVersion and CreatedVersion
                For Each TheNode In MyStoreNodes
                    ' Every node is stamped with version 1 and the store then moves to 2. Readers
                    ' continuing from LastVersion 1 see only edits made after the reset.
                    TheNode.Value.ChangedVersion = CurrentVersion
                    TheNode.Value.ChangedMetadataVersion = CurrentVersion
                    TheNode.Value.CreatedVersion = CurrentVersion
                Next
                ' As in GetChanges, edits from here on get a version above the readers' LastVersion.
                CurrentVersionValue += 1UL

                ' History from before the reset uses old version numbers, so it is dropped along
                ' with the trimming mark.
                MyRemovedNodes.Clear()
                OldestHistoricVersionValue = 0
            End SyncLock

            Return LastChanges
        End Function

        ''' <summary>
        ''' Keeps CurrentChangeSummary a rolling 60-second window. Each expired ChangeInfo has its
        ''' counts subtracted, and the oldest-change time moves to the next entry. Entries with a
        ''' future time are also dropped.
        ''' </summary>
        Private Sub CleanupChangeSummary()
            'Remove all change history that is too old.
            While CurrentChangeStatistics.Any AndAlso ((Now - CurrentChangeStatistics.Peek.At).TotalSeconds > MaximumStatisticsS OrElse Date.Compare(CurrentChangeStatistics.Peek.At, Now) > 0)

                'Remove time boxed statistics
                Dim removedInfo As ChangeInfo = CurrentChangeStatistics.Dequeue
                ' The totals are kept by adding and subtracting per entry, so they always equal
                ' the sum of the entries still in the queue.
                CurrentChangeSummaryValue.Added = CurrentChangeSummaryValue.Added - removedInfo.Added
                CurrentChangeSummaryValue.Updated = CurrentChangeSummaryValue.Updated - removedInfo.Updated
                CurrentChangeSummaryValue.MetadataUpdated = CurrentChangeSummaryValue.MetadataUpdated - removedInfo.MetadataUpdated
                CurrentChangeSummaryValue.Removed = CurrentChangeSummaryValue.Removed - removedInfo.Removed

                If CurrentChangeStatistics.Any Then

                    'Update oldest time
                    CurrentChangeSummaryValue.OldestChange = CurrentChangeStatistics.Peek.At

                Else

                    'Update oldest/newest time to "nothing"
                    CurrentChangeSummaryValue.OldestChange = Nothing
                    CurrentChangeSummaryValue.NewestChange = Nothing

                End If

            End While
        End Sub

        ''' <summary>
        ''' Counts from one ApplyChanges call and the local time it finished.
        ''' </summary>
        Friend Class ChangeInfo
            Public At As Date
            Public Added As Integer
            Public Removed As Integer
            Public Updated As Integer
            Public MetadataUpdated As Integer
        End Class

        ''' <summary>
        ''' Totals across the rolling window. LastReset records when the summary was created or last
        ''' reset.
        ''' </summary>
        Public Class ChangeSummary
            Public OldestChange As Date
            Public NewestChange As Date
            Public Added As Integer
            Public Removed As Integer
            Public Updated As Integer
            Public MetadataUpdated As Integer
            ''' <summary>
            ''' Initialised from local time when the summary is constructed.
            ''' </summary>
            Public LastReset As Date = Now

            ''' <summary>
            ''' All fields are Date or Integer, so MemberwiseClone gives a fully separate copy.
            ''' </summary>
            Friend Function CloneMe() As ChangeSummary
                Return DirectCast(MemberwiseClone(), ChangeSummary)
            End Function

            ''' <summary>Clear all variables. Other than restart point in time.</summary>
            Public Sub Reset()
                ' Reset also sets LastReset to the current time.
                OldestChange = Nothing
                NewestChange = Nothing
                Added = 0
                Removed = 0
                Updated = 0
                MetadataUpdated = 0
                LastReset = Now
            End Sub

        End Class

        ''' <summary>
        ''' One change set produced by GetChanges and consumed by ApplyChanges. Removed and
        ''' metadata-only records carry Item set to Nothing.
        ''' </summary>
        Public Class StoreChanges
            Public LastVersion As ULong
            Public Changes As IList(Of StoreNode)
            Public RequiresVersionReset As Boolean
            Public StoreInstanceId As Guid      ' use this to verify this data change actually belongs to this store.
            Public TrackingReset As Boolean     ' If this value is TRUE, the destination should be purged before adding items in this data change set.
            Public Timestamp As Long
            Public TimestampFrequency As Long
            Public TimeUtc As Date
        End Class

        ''' <summary>Apply changes to a store we do not own. This will add, update, or remove items to match a writable store.</summary>
        Public Sub ApplyChanges(TheChanges As StoreChanges)
            ' Only read-only stores apply change sets. Writers make their own changes and hand
            ' them out through GetChanges.
            If IsWritable Then Throw New InvalidOperationException("Cannot apply changes to a writable store.")

            'Warning: ItemChanged events are not sent during an item ADD or REMOVE action.
            Dim UpdateEventQueue As New Queue(Of ItemChangedMessageArgs)

            SyncLock MyLock
                ' Stores the source's timestamps so Timestamp, TimestampFrequency and TimeUtc
                ' report the time of the data rather than the local clock.
                TimestampValue = TheChanges.Timestamp
                TimestampFrequencyValue = TheChanges.TimestampFrequency
                TimeUtcValue = TheChanges.TimeUtc

                'If the change set indicates change tracking was reset at its source, reset change tracking for this store so we add everything.
                If TheChanges.TrackingReset Then ResetChanges()

                'Track our statistics for this change
                Dim TheChangeInfo As New ChangeInfo

                ' Applied in the order received. Adds and removals raise ItemAdded and ItemRemoved
                ' directly; updates are queued as ItemChanged records.
                For Each TheNode In TheChanges.Changes
                    ApplyChangeToStore(TheNode, TheChangeInfo, UpdateEventQueue)
                Next

                ' Uses local time, which matches the Now comparisons in CleanupChangeSummary.
                TheChangeInfo.At = Now

                'Update overall stats
                CurrentChangeSummaryValue.Added = CurrentChangeSummaryValue.Added + TheChangeInfo.Added
                ' Window totals grow here and shrink in CleanupChangeSummary as entries age out.
                CurrentChangeSummaryValue.Updated = CurrentChangeSummaryValue.Updated + TheChangeInfo.Updated
                CurrentChangeSummaryValue.MetadataUpdated = CurrentChangeSummaryValue.MetadataUpdated + TheChangeInfo.MetadataUpdated
                CurrentChangeSummaryValue.Removed = CurrentChangeSummaryValue.Removed + TheChangeInfo.Removed
                CurrentChangeSummaryValue.NewestChange = TheChangeInfo.At

                'Update rolling window stats
                If Not CurrentChangeStatistics.Any Then
                    ' The first entry in an empty window sets the oldest-change time.
                    CurrentChangeSummaryValue.OldestChange = TheChangeInfo.At
                End If
                CurrentChangeStatistics.Enqueue(TheChangeInfo)
                ' Cleaning right after adding keeps the window bounded even if no more sets arrive
                ' for a while.
                CleanupChangeSummary()

                'Using last Version for this read set for the filtered store
                CurrentVersionValue = TheChanges.LastVersion
            End SyncLock

            'Group update by Node ID, min old metadata version and max new version
            For Each UpdateEventGroup In UpdateEventQueue.GroupBy(Function(WE) WE.StoreNodeId)
                ' Records are grouped per node id. The message reports the earliest old item and
                ' metadata version and the latest new item and version, so one message covers
                ' several updates in a set.
                Dim OldestChange As ItemChangedMessageArgs = (From G In UpdateEventGroup Order By G.OldMetadataVersion).First
                Dim NewestChange As ItemChangedMessageArgs = (From G In UpdateEventGroup Order By G.NewMetadataVersion Descending).First
                ' The message is metadata-only only when every grouped update was.
                Dim MetadataOnly As Boolean = UpdateEventGroup.All(Function(G) G.OnlyMetadataChanged)

                Dim tempChangeId As Guid? = _ChangeId

                ' Sent after the lock is released, on MyEventPool, and timed like the other
                ' messages.
                MyEventPool.Run(Sub()
                                    Dim timer As Stopwatch = Stopwatch.StartNew
                                    Message_ItemChanged.SendMessage(New ItemChangedMessageArgs(Me) With {.OldItem = OldestChange.OldItem, .NewItem = NewestChange.NewItem, .StoredType = NewestChange.StoredType, .OldMetadataVersion = OldestChange.OldMetadataVersion, .NewMetadataVersion = NewestChange.NewMetadataVersion, .OnlyMetadataChanged = MetadataOnly, .ParentPersistentKey = NewestChange.ParentPersistentKey, .ChangeId = tempChangeId})

                                    If timer.Elapsed > MaximumEventCallTimeWarning Then
                                        _Trace.Warning("Event ItemChanged took too long ({elapsed}) on '{storedType}'.", timer.Elapsed, NewestChange.StoredType)
                                    End If
                                End Sub, Nothing)
            Next
        End Sub

#End Region

#Region "History Reset"
        'This section resets the entire store.

        Public Sub ResetChanges()
            ' Read-only stores only. The lock is taken with no timeout, and every index is
            ' replaced so the next applied set starts from nothing.
            If IsWritable Then Throw New InvalidOperationException("Cannot reset writable store.")
            Monitor.Enter(MyLock)
            Try
                ' The items leave the store, so their change handlers go with them.
                For Each TheNode In MyStoreNodes.Values
                    ' Unhooks every item before the indexes are replaced, so items that are no
                    ' longer stored stop reaching Item_Changed.
                    RemoveHandler TheNode.Item.Changed, AddressOf Item_Changed
                Next
                ' Fresh dictionaries, with the identity comparer reapplied to the item index.
                MyTypeStore = New Dictionary(Of Type, ICollection(Of Guid))
                MyStoreNodes = New Dictionary(Of Guid, StoreNode)
                MyStoreNodesByItem = New Dictionary(Of IStorable, StoreNode)(New ItemEqualityComparer)
                MyStoreNodesBySeekingPersistentKey = New Dictionary(Of String, IList(Of StoreNode))
                MyStoreNodesByPersistentKey = New Dictionary(Of String, StoreNode)
                MyRemovedNodes = New Queue(Of RemovedStoreNode)
                OldestHistoricVersionValue = 0
                ' Version 0 makes every node in the next change set newer than this reader.
                CurrentVersionValue = 0
                CurrentChangeStatistics.Clear()
                CurrentChangeSummaryValue.Reset()
            Finally
                ' The lock is released before the reset message is queued. Being in Finally, the
                ' message is queued even if the reset throws.
                Monitor.Exit(MyLock)
                Dim TheChangeId As Guid? = _ChangeId
                MyEventPool.Run(Sub()
                                    Dim timer As Stopwatch = Stopwatch.StartNew
                                    Message_StoreReset.SendMessage(New StoreResetMessageArgs(Me) With {.ChangeId = TheChangeId})
                                    If timer.Elapsed > MaximumEventCallTimeWarning Then
                                        _Trace.Warning("Event StoreReset took too long ({elapsed}).", timer.Elapsed)
                                    End If
                                End Sub, Nothing)
            End Try
        End Sub

        ''' <summary>
        ''' A removed node and the local time it left the store, which GetChanges uses to age out
        ''' history.
        ''' </summary>
        Private Class RemovedStoreNode
            Public ReadOnly RemovedAt As Date
            Public ReadOnly Node As StoreNode
            Public Sub New(TheNode As StoreNode)
                Node = TheNode
                ' Local time, compared against Now in GetChanges.
                RemovedAt = Now
            End Sub
        End Class

#End Region

#Region "Comparer"

        ''' <summary>
        ''' Makes the item index compare by reference. An item's own Equals and GetHashCode
        ''' overrides are ignored, so equal but separate objects stay separate entries.
        ''' </summary>
        Private Class ItemEqualityComparer
            Implements IEqualityComparer(Of IStorable)
            Public Overloads Function Equals(x As IStorable, y As IStorable) As Boolean Implements IEqualityComparer(Of IStorable).Equals
                Return x Is y
            End Function
            Public Overloads Function GetHashCode(obj As IStorable) As Integer Implements IEqualityComparer(Of IStorable).GetHashCode
                ' The identity hash matches the reference comparison and does not change if the
                ' item's fields change.
                Return Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
            End Function
        End Class

#End Region

#Region "Lock"

        ''' <summary>Current (channel) ID in the lock</summary>
        Private _LockThreadId As Integer

        ''' <summary>A thread outside of the store specified an identifier to share and it was acquired in the lock.</summary>
        Private _ChangeId As Guid?

#Region "Thread"

        ''' <summary>The amount of time a thread is allowed to spend in a lock-context/synchronized-block.</summary>
        <ThreadStatic>
        Private Shared ThreadLockTimeoutValue As TimeSpan?

        ''' <summary>
        ''' Runs an action under the store lock with the calling thread's timeout. It throws
        ''' ApplicationException if the lock cannot be taken in time, and releases the lock even if
        ''' the action throws.
        ''' </summary>
        Public Sub UsingLock(TheAction As Action)
            If Not Monitor.TryEnter(MyLock, ThreadLockTimeout) Then
                Throw New ApplicationException
            End If

            Try
                TheAction.Invoke()
            Finally
                _LockThreadId = Nothing
                Monitor.Exit(MyLock)
            End Try
        End Sub

        ''' <summary>Used by derived store if a regular lock is needed rather than a directed-queue lock.</summary>
        Public Function UsingLock(Of ReturnT)(TheFunc As Func(Of ReturnT)) As ReturnT
            ' Same as the Action form, returning the function's result.
            If Not Monitor.TryEnter(MyLock, ThreadLockTimeout) Then
                Throw New ApplicationException
            End If

            Try
                Return TheFunc.Invoke()
            Finally
                _LockThreadId = Nothing
                Monitor.Exit(MyLock)
            End Try
        End Function

        ''' <summary>
        ''' Takes the lock and returns a context whose disposal restores the outer ChangeId and
        ''' releases the lock. Monitor.Exit must run on the thread that entered, so the context must
        ''' be disposed on that same thread. Throws TimeoutException when the lock cannot be taken
        ''' in time.
        ''' </summary>
        Public Function UsingLockContext(Optional ChangeId As Guid? = Nothing, Optional LockTimeout As TimeSpan? = Nothing) As DisposableContext
            If Not Monitor.TryEnter(MyLock, If(LockTimeout, ThreadLockTimeout)) Then
                Throw New TimeoutException
            End If

            ' ChangeId is set once the lock is held. Events built while the lock is held carry it
            ' in their ChangeId. A nested context without one keeps the outer id, and each
            ' context gives back the id it found when it is disposed.
            Dim OuterChangeId As Guid? = _ChangeId
            ' Example: an outer context with id A around an inner one with no id keeps A. An inner
            ' context with id B switches to B until it is disposed, then A is restored.
            _ChangeId = If(ChangeId, OuterChangeId)
            Return New DisposableContext(
                Sub()
                    _ChangeId = OuterChangeId
                    _LockThreadId = Nothing
                    Monitor.Exit(MyLock)
                End Sub, False)
        End Function

        ''' <summary>
        ''' Monitor.IsEntered is True only when the calling thread holds the lock.
        ''' </summary>
        Public Function IsInLock() As Boolean
            Return Monitor.IsEntered(MyLock)
        End Function

#End Region

#End Region

#Region "Create a Copy"

        ''' <summary>
        ''' Builds a read-only, non-tracking copy under the lock. Nodes are cloned, and each index
        ''' is rebuilt to point at the clones, so the copy's indexes stay consistent with each
        ''' other. The copy has no notification workers or cleanup timer, because Create is not
        ''' used.
        ''' </summary>
        Public Function AsSnapshot() As Store
            SyncLock MyLock
                'Create a new read-only store
                Dim NewStore As New Store(False, Nothing)

                'Set flags and version
                NewStore.IsWritableValue = False
                NewStore.IsTrackingChangesValue = False
                NewStore.CurrentVersionValue = CurrentVersion

                ' The other indexes are rebuilt from this dictionary, so they all refer to the
                ' cloned nodes.
                NewStore.MyStoreNodes = MyStoreNodes.ToDictionary(Function(KV) KV.Key, Function(KV) KV.Value.CloneMe(False))
                ' Each type set is copied into a new HashSet, so later changes to this store do
                ' not affect the copy.
                NewStore.MyTypeStore = MyTypeStore.ToDictionary(Function(KV) KV.Key, Function(KV) DirectCast(New System.Collections.Generic.HashSet(Of Guid)(KV.Value), ICollection(Of Guid)))
                ' Keyed by each clone's item through the identity comparer.
                NewStore.MyStoreNodesByItem = NewStore.MyStoreNodes.ToDictionary(Function(KV) KV.Value.Item, Function(KV) KV.Value, New ItemEqualityComparer)
                ' The key index maps to the copy's node with the same id, not to this store's
                ' node.
                NewStore.MyStoreNodesByPersistentKey = MyStoreNodesByPersistentKey.ToDictionary(Function(KV) KV.Key, Function(KV) NewStore.MyStoreNodes(KV.Value.Id))
                ' Seeking lists are rebuilt in their original order from the copy's own nodes.
                NewStore.MyStoreNodesBySeekingPersistentKey = MyStoreNodesBySeekingPersistentKey.ToDictionary(Function(KV) KV.Key, Function(KV) DirectCast(KV.Value.Select(Function(N) NewStore.MyStoreNodes(N.Id)).ToList, IList(Of StoreNode)))

                Return NewStore
            End SyncLock
        End Function

#End Region

#Region "Throttle Callbacks"

        ''' <summary>
        ''' Background pool for persistent saves and deletes. SavePersistentItem drops saves by its
        ''' WaitingTaskCount when DropPersistentSavesOnOverflow is set.
        ''' </summary>
        Private _PersistentSaveThreadPool As New ThreadPool(1, 1000, Nothing, Threading.ThreadPriority.Normal)

#End Region

        ''' <summary>
        ''' Built with TrackingResetTimeout, 30000 ms. GetChanges calls CallSoon on it with
        ''' SuspendChangeTracking.
        ''' </summary>
        Private GetChangesReset As New DelayedAction(CInt(TrackingResetTimeout.TotalMilliseconds), Nothing)

#Region "Message Args"

        ''' <summary>
        ''' Private, so it is thrown and caught only inside the store. LoadPersistentItems catches
        ''' it to report a duplicate node id and continue loading.
        ''' </summary>
        Private Class StoreArgumentException
            Inherits ArgumentException

            Public Sub New(Message As String, Param As String)
                MyBase.New(Message, Param)
            End Sub
        End Class

        ''' <summary>
        ''' Carries only the sender store; sent when a persistent save was skipped.
        ''' </summary>
        Public Class DroppedPersistentSaveMessageArgs
            Inherits MessageArgs(Of Store)

            Public Sub New(Sender As Store)
                MyBase.New(Sender)
            End Sub
        End Class

        ''' <summary>
        ''' Parent is filled only for local adds. ChangeId is the id of the enclosing
        ''' UsingLockContext at the time of the add.
        ''' </summary>
        Public Class ItemAddedMessageArgs
            Inherits MessageArgs(Of Store)

            Public Item As IStorable
            Public Parent As IStorable
            Public StoredType As Type
            Public ParentPersistentKey As String
            Public ObjectId As Guid
            Public ParentObjectId As Guid?
            Public ChangeId As Guid?
            Public IsPersistent As Boolean
            Public IsSeekingParent As Boolean

            Public Sub New(Sender As Store)
                MyBase.New(Sender)
            End Sub
        End Class

        Public Class ItemChangedMessageArgs
            Inherits MessageArgs(Of Store)

            ''' <summary>
            ''' Friend and used only to group update records in ApplyChanges. Coalescing in the
            ''' ItemChanged queue uses ObjectId instead.
            ''' </summary>
            Friend StoreNodeId As Guid
            Public OldItem As IStorable
            Public NewItem As IStorable
            Public StoredType As Type
            Public ParentPersistentKey As String
            Public OldMetadataVersion As ULong
            Public NewMetadataVersion As ULong
            Public ObjectId As Guid
            Public ParentObjectId As Guid?
            Public Parent As IStorable
            Public ChangeId As Guid?
            Public IsLink As Boolean
            Public IsPersistent As Boolean
            Public IsSeekingParent As Boolean
            Public OnlyMetadataChanged As Boolean
            Public FromPropertyChange As Boolean

            Public Sub New(Sender As Store)
                MyBase.New(Sender)
            End Sub
        End Class

        ''' <summary>
        ''' Built before the removal, so Parent and ParentObjectId describe the links as they were
        ''' before anything was detached.
        ''' </summary>
        Public Class ItemRemovedMessageArgs
            Inherits MessageArgs(Of Store)

            Public Item As IStorable
            Public Parent As IStorable
            Public ParentPersistentKey As String
            Public StoredType As Type
            Public ObjectId As Guid
            Public ParentObjectId As Guid?
            Public ChangeId As Guid?
            Public IsPersistent As Boolean
            Public IsSeekingParent As Boolean

            Public Sub New(Sender As Store)
                MyBase.New(Sender)
            End Sub
        End Class

        ''' <summary>
        ''' ChangeId is the id that was current when ResetChanges finished.
        ''' </summary>
        Public Class StoreResetMessageArgs
            Inherits MessageArgs(Of Store)

            Public ChangeId As Guid?

            Public Sub New(Sender As Store)
                MyBase.New(Sender)
            End Sub
        End Class

        ''' <summary>
        ''' Sent once for each item that LoadPersistentItems added successfully.
        ''' </summary>
        Public Class LoadedPersistentItemMessageArgs
            Inherits MessageArgs(Of Store)

            Public Property Item As IStorable

            Public Sub New(Sender As Store)
                MyBase.New(Sender)
            End Sub
        End Class

        ''' <summary>
        ''' LoadError is the load or add exception, or a plain Exception when a stored entry lacked
        ''' its item or node.
        ''' </summary>
        Public Class LoadPersistentItemFailedMessageArgs
            Inherits MessageArgs(Of Store)

            Public Property LoadError As Exception

            Public Sub New(Sender As Store)
                MyBase.New(Sender)
            End Sub
        End Class

#End Region

    End Class

End Namespace
