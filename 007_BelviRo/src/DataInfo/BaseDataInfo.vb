' Bridges an OmniStore Store to INotifyPropertyChanged for view-facing data models: the
' constructor subscribes to the store's add, change, remove and reset messages and reflects over
' the subclass's public properties. Store messages are matched against the types a subclass
' registered with RegisterWatchType, walking the item's runtime type up its base chain, and the
' first matching registration supplies the property names to raise and an optional callback. Those
' names pass through FilterNonChanged, which compares each property's current getter value with a
' cached last value. Survivors are merged into a pending set and drained by RaiseChangedDelayed,
' either at once or after a coalescing delay, and optionally marshalled through the dispatcher.
' Value providers, periodic timers, a shared weak instance registry, history and timing statistics
' feed or observe the same RaiseChanged path, and Dispose detaches them.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Threading
Imports BelviRo.OmniStore

Namespace DataInfo
''' <summary>
''' Used to provide notifications in data models so View Models and convert
''' between Model and View data. This does NOT trigger a change in the
''' data store.
''' </summary>
Public MustInherit Class BaseDataInfo
    Implements INotifyPropertyChanged, IPropertyChangeTarget, IDisposable

    ''' <summary>
    ''' Subscribes to the store, resolves a dispatcher, builds the per-property change cache from
    ''' reflection, and registers the instance in the shared weak registry. Field initializers such
    ''' as ChangedPropertiesAction and the dictionaries have already run when this body starts, so
    ''' they can be used here.
    ''' </summary>
    Sub New(ByVal TheStore As Store)
        Me.StoreValue = TheStore

        ' Each listener routes to a one-argument handler that drops the message while frozen and
        ' then forwards to the worker overload. UseSynchronizationContext is passed as False; any
        ' marshalling to a UI thread happens later in RaiseChangedDelayed through Dispatcher.
        Me._Store_ItemAdded = Store.Message_ItemAdded.CreateListener(TheStore, AddressOf Me.StoreValue_ItemAdded, UseSynchronizationContext:=False)
        Me._Store_ItemChanged = Store.Message_ItemChanged.CreateListener(TheStore, AddressOf Me.StoreValue_ItemChanged, UseSynchronizationContext:=False)
        Me._Store_ItemRemoved = Store.Message_ItemRemoved.CreateListener(TheStore, AddressOf Me.StoreValue_ItemRemoved, UseSynchronizationContext:=False)
        Me._Store_StoreReset = Store.Message_StoreReset.CreateListener(TheStore, AddressOf Me.StoreValue_StoreReset, UseSynchronizationContext:=False)

        ' Dispatcher is a ReadOnly field, which VB allows to be assigned here, including ByRef
        ' through TryResolve. When nothing is registered, the no-op queue is used and a warning is
        ' traced, so later code can call Dispatcher without a null check.
        If Not Dependencies.TryResolve(Me.Dispatcher) Then
            Me.Dispatcher = DispatcherQueue.DispatcherQueueNop.Instance
            Trace.TraceWarning($"No IDispatcherQueue registered for '{Me.GetType.FullName}'. Using DispatcherQueueNop.")
        End If

        ' This setting is applied only to the action object created by the field initializer;
        ' SetCoalescePropertyChangeTiming replaces that object without setting it again.
        Me.ChangedPropertiesAction.NoMarshalToCallerThreadContext = False

        ' Names of BaseDataInfo's own public properties (Store, IsFrozen, NoFilter and so on) are
        ' excluded, so AllProperties holds only properties a subclass adds. A subclass property
        ' that reuses one of those names by shadowing is excluded as well, because the match is by
        ' name alone.
        Dim BaseProperties = GetType(BaseDataInfo).GetProperties(BindingFlags.Public Or BindingFlags.Instance).Select(Function(P) P.Name)
        Me.AllProperties = Me.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance) _
                                    .Where(Function(PI) Not BaseProperties.Contains(PI.Name)) _
                                    .ToArray

        ' Each subclass property gets one LastPropertyValue, which selects the comparison
        ' FilterNonChanged will use: text equality for String, boxed Equals for value types,
        ' SequenceEqual for declared IEnumerable(Of T), and reference identity otherwise.
        For Each PI In Me.AllProperties
            ' String is tested first. It is not a generic type, so it could never reach the
            ' IEnumerable(Of ) branch anyway, but it needs its own text comparison.
            If PI.PropertyType.Equals(GetType(String)) Then
                Me.LastPropertyValues(PI.Name) = New LastPropertyValue With {.PropertyInfo = PI, .IsString = True}
            ElseIf PI.PropertyType.IsGenericType AndAlso
                    PI.PropertyType.GetGenericTypeDefinition.Equals(GetType(IEnumerable(Of ))) Then
                ' Only a property whose declared type is exactly IEnumerable(Of T) reaches this
                ' point. A List(Of T) or array property fails the generic-definition test and
                ' falls to the reference-identity branch.
                Dim EnumerableType = PI.PropertyType.GetGenericArguments()(0)
                ' Picks Enumerable.SequenceEqual(first, second) by its two parameters, which
                ' leaves out the comparer overload. SingleOrDefault yields Nothing if no overload
                ' matches and throws if more than one does.
                Dim SequenceEqualMethod = GetType(Enumerable).GetMember("SequenceEqual", BindingFlags.Static Or BindingFlags.Public).Cast(Of MethodInfo) _
                            .Where(Function(M) M.GetParameters.Count = 2) _
                            .SingleOrDefault

                ' The open generic method is closed over the element type. For example, a property
                ' of type IEnumerable(Of Integer) gets SequenceEqual(Of Integer), which
                ' FilterNonChanged later invokes by reflection with the new and cached sequences.
                If (Not SequenceEqualMethod Is Nothing) AndAlso (SequenceEqualMethod.GetGenericArguments.Count = 1) Then
                    SequenceEqualMethod = SequenceEqualMethod.MakeGenericMethod({EnumerableType})

                    Me.LastPropertyValues(PI.Name) = New LastPropertyValue With {.PropertyInfo = PI,
                                                                                 .IsIEnumerable = True,
                                                                                 .EnumerableSequenceEqual = SequenceEqualMethod}
                Else
                    ' The fallback when no usable SequenceEqual is found: IEnumerable(Of T) is an
                    ' interface, so IsValueType is False and the property is compared by reference
                    ' identity.
                    Me.LastPropertyValues(PI.Name) = New LastPropertyValue With {.PropertyInfo = PI, .IsValueType = PI.PropertyType.IsValueType}
                End If
            Else
                ' Covers value types, including Nullable(Of T), whose PropertyType.IsValueType is
                ' True, and every other reference type.
                Me.LastPropertyValues(PI.Name) = New LastPropertyValue With {.PropertyInfo = PI, .IsValueType = PI.PropertyType.IsValueType}
            End If
        Next

        'For tracing
        Me.CurrentType = Me.GetType

        ' The registry holds weak references, so registering here does not keep a model alive.
        ' Dead entries are pruned on every construction, iterating backwards so that RemoveAt does
        ' not shift indices still to be visited.
        SyncLock BaseDataInfo.InstancesLock
            Me.InstanceReference = New WeakReference(Me)
            BaseDataInfo.Instances.Add(Me.InstanceReference)

            'Cleanup
            For Index = BaseDataInfo.Instances.Count - 1 To 0 Step -1
                ' IsAlive turns false once the target has been collected; Dispose removes its own
                ' entry directly instead of waiting for this pass.
                If Not BaseDataInfo.Instances(Index).IsAlive Then BaseDataInfo.Instances.RemoveAt(Index)
            Next
        End SyncLock

        'Auto-incrementing..
        Me.ChangeTracingIndex = Threading.Interlocked.Increment(BaseDataInfo.ChangeTracingIndexInitial)
    End Sub

#Region " Store "
    ''' <summary>
    ''' Becomes Nothing after Dispose, which every store handler checks first so that messages
    ''' arriving late are ignored.
    ''' </summary>
    Public ReadOnly Property Store As Store
        Get
            Return Me.StoreValue
        End Get
    End Property
    Private StoreValue As Store

    ''' <summary>
    ''' These listener fields keep the store subscriptions referenced for the life of the instance.
    ''' </summary>
    Private _Store_ItemAdded As Messaging.MessageListener(Of Store, Store.ItemAddedMessageArgs)
    Private _Store_ItemChanged As Messaging.MessageListener(Of Store, Store.ItemChangedMessageArgs)
    Private _Store_ItemRemoved As Messaging.MessageListener(Of Store, Store.ItemRemovedMessageArgs)
    Private _Store_StoreReset As Messaging.MessageListener(Of Store, Store.StoreResetMessageArgs)

    ''' <summary>
    ''' Used only when RequireMarshalToUiThread is True: NeedsMarshalling decides whether
    ''' RaiseChangedDelayed re-queues itself on the dispatcher.
    ''' </summary>
    Public ReadOnly Dispatcher As DispatcherQueue.IDispatcherQueue
#End Region

#Region " Require marshal to UI Thread "
    ''' <summary>
    ''' If true, causes all triggers to marshal to the UI context.
    ''' </summary>
    ''' <returns></returns>
    Public Property RequireMarshalToUiThread As Boolean = False
#End Region

#Region " Freeze "
    ''' <summary>
    ''' While True, the four message handlers drop store messages instead of queueing them; Thaw
    ''' compensates by raising all properties.
    ''' </summary>
    Public ReadOnly Property IsFrozen As Boolean
        Get
            Return Me.IsFrozenValue
        End Get
    End Property
    Private IsFrozenValue As Boolean
#End Region

    ''' <summary>
    ''' When False, ItemChanged messages flagged OnlyMetadataChanged are discarded before any watch
    ''' lookup, history or tracing.
    ''' </summary>
    Public Property TriggerOnOnlyMetadataChanges As Boolean = False

#Region " Watch Types "
    ''' <summary>
    ''' Shorthand that registers the given names for all four change kinds, because All sets every
    ''' flag bit.
    ''' </summary>
    Protected Sub RegisterWatchType(Of WatchT As {Class, IStorable})(ByVal ParamArray PropertyNames As String())
        Me.RegisterWatchType(Of WatchT)(PropertyChangeTypes.All, PropertyNames)
    End Sub

    ''' <summary>
    ''' Maps a watched store type to the properties to raise for each change kind. An empty or
    ''' missing name list means every subclass property and also sets the matching All flag, which
    ''' lets a handler raise one empty-name event when NoFilter is on. A repeat call for the same
    ''' type merges names case-insensitively. For example, registering Add with {"A"} and then
    ''' Add|Change with {"a","B"} leaves Add as {"A","B"} and Change as {"a","B"}.
    ''' </summary>
    Protected Overridable Sub RegisterWatchType(Of WatchT As {Class, IStorable})(ByVal ThePropertyChangeTypes As PropertyChangeTypes, ByVal ParamArray PropertyNames As String())
        Dim WatchedType = GetType(WatchT)
        Dim AllPropertiesChanged = False

        ' A ParamArray called with no arguments arrives as an empty array, so both the Nothing and
        ' the empty case fall through to the full property list.
        If PropertyNames Is Nothing OrElse PropertyNames.Length = 0 Then
            PropertyNames = Me.AllProperties.Select(Function(PI) PI.Name).ToArray
            AllPropertiesChanged = True
        End If

        Dim TypePayload As WatchType = Nothing
        ' When the type is already registered, the All flags are assigned, not combined, so each
        ' one reflects only the most recent call that included that change kind.
        If WatchTypes.TryGetValue(WatchedType, TypePayload) Then
            If (ThePropertyChangeTypes And PropertyChangeTypes.Add) = PropertyChangeTypes.Add Then
                TypePayload.PropertiesChangedAdd = TypePayload.PropertiesChangedAdd.Union(PropertyNames, StringComparer.OrdinalIgnoreCase).ToArray
                TypePayload.PropertiesChangedAddAll = AllPropertiesChanged
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Remove) = PropertyChangeTypes.Remove Then
                TypePayload.PropertiesChangedRemove = TypePayload.PropertiesChangedRemove.Union(PropertyNames, StringComparer.OrdinalIgnoreCase).ToArray
                TypePayload.PropertiesChangedRemoveAll = AllPropertiesChanged
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Change) = PropertyChangeTypes.Change Then
                TypePayload.PropertiesChangedChange = TypePayload.PropertiesChangedChange.Union(PropertyNames, StringComparer.OrdinalIgnoreCase).ToArray
                TypePayload.PropertiesChangedChangeAll = AllPropertiesChanged
            End If

            ' Reset has no All flag. The reset handler always sends its collected names through
            ' RaiseChanged and never takes the single empty-name shortcut.
            If (ThePropertyChangeTypes And PropertyChangeTypes.Reset) = PropertyChangeTypes.Reset Then
                TypePayload.PropertiesChangedReset = TypePayload.PropertiesChangedReset.Union(PropertyNames, StringComparer.OrdinalIgnoreCase).ToArray
            End If
        Else
            ' A new payload starts with empty name arrays for every kind that is not selected, so
            ' handlers see an empty list, not Nothing.
            Dim NewTypePayload As New WatchType With {.TypeToWatch = WatchedType}

            If (ThePropertyChangeTypes And PropertyChangeTypes.Add) = PropertyChangeTypes.Add Then
                NewTypePayload.PropertiesChangedAdd = PropertyNames
                NewTypePayload.PropertiesChangedAddAll = AllPropertiesChanged
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Remove) = PropertyChangeTypes.Remove Then
                NewTypePayload.PropertiesChangedRemove = PropertyNames
                NewTypePayload.PropertiesChangedRemoveAll = AllPropertiesChanged
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Change) = PropertyChangeTypes.Change Then
                NewTypePayload.PropertiesChangedChange = PropertyNames
                NewTypePayload.PropertiesChangedChangeAll = AllPropertiesChanged
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Reset) = PropertyChangeTypes.Reset Then
                NewTypePayload.PropertiesChangedReset = PropertyNames
            End If

            Me.WatchTypes.Add(WatchedType, NewTypePayload)
        End If
    End Sub

    ''' <summary>
    ''' Attaches one callback per selected change kind for the type, to run after any property
    ''' notifications for that kind. Setting a second callback for a kind that already has one
    ''' throws, so callbacks are never silently replaced. A type registered only through this
    ''' overload keeps empty name arrays and raises no property changes, only the callback.
    ''' </summary>
    Protected Sub RegisterWatchType(Of WatchT As {Class, IStorable})(ByVal ThePropertyChangeTypes As PropertyChangeTypes, ByVal NotificationCallback As Action)
        Dim WatchedType = GetType(WatchT)
        Dim TypePayload As WatchType = Nothing

        If Me.WatchTypes.TryGetValue(WatchedType, TypePayload) Then
            ' Each selected kind is checked on its own. A mixed call can therefore assign some
            ' kinds before throwing on a later one, leaving the earlier assignments in place.
            If (ThePropertyChangeTypes And PropertyChangeTypes.Add) = PropertyChangeTypes.Add Then
                If Not TypePayload.CallbackChangedAdd Is Nothing Then
                    Throw New Exception($"Cannot set add notification callback for {WatchedType.Name}. One is already present.")
                Else
                    TypePayload.CallbackChangedAdd = NotificationCallback
                End If
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Remove) = PropertyChangeTypes.Remove Then
                If Not TypePayload.CallbackChangedRemove Is Nothing Then
                    Throw New Exception($"Cannot set remove notification callback for {WatchedType.Name}. One is already present.")
                Else
                    TypePayload.CallbackChangedRemove = NotificationCallback
                End If
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Change) = PropertyChangeTypes.Change Then
                If Not TypePayload.CallbackChangedChanged Is Nothing Then
                    Throw New Exception($"Cannot set changed notification callback for {WatchedType.Name}. One is already present.")
                Else
                    TypePayload.CallbackChangedChanged = NotificationCallback
                End If
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Reset) = PropertyChangeTypes.Reset Then
                If Not TypePayload.CallbackChangedReset Is Nothing Then
                    Throw New Exception($"Cannot set reset notification callback for {WatchedType.Name}. One is already present.")
                Else
                    TypePayload.CallbackChangedReset = NotificationCallback
                End If
            End If
        Else
            ' New registrations cannot conflict, so the callback is assigned to every selected
            ' kind without checks.
            Dim NewWatchType As New WatchType With {.TypeToWatch = WatchedType}

            If (ThePropertyChangeTypes And PropertyChangeTypes.Add) = PropertyChangeTypes.Add Then
                NewWatchType.CallbackChangedAdd = NotificationCallback
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Remove) = PropertyChangeTypes.Remove Then
                NewWatchType.CallbackChangedRemove = NotificationCallback
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Change) = PropertyChangeTypes.Change Then
                NewWatchType.CallbackChangedChanged = NotificationCallback
            End If

            If (ThePropertyChangeTypes And PropertyChangeTypes.Reset) = PropertyChangeTypes.Reset Then
                NewWatchType.CallbackChangedReset = NotificationCallback
            End If

            Me.WatchTypes.Add(WatchedType, NewWatchType)
        End If
    End Sub

    ''' <summary>
    ''' Keyed by exact Type. Handlers walk from the item's runtime type through its base types, so a
    ''' registration for a base class also covers derived items unless a closer type is registered.
    ''' </summary>
    Private WatchTypes As New Dictionary(Of Type, WatchType)

    ''' <summary>
    ''' Per-type registration: one name list, one All flag (except Reset) and one callback for each
    ''' change kind.
    ''' </summary>
    Private Class WatchType
        Public TypeToWatch As Type
        Public PropertiesChangedAdd As String() = {}
        Public CallbackChangedAdd As Action
        Public PropertiesChangedAddAll As Boolean
        Public PropertiesChangedRemove As String() = {}
        Public PropertiesChangedRemoveAll As Boolean
        Public CallbackChangedRemove As Action
        Public PropertiesChangedChange As String() = {}
        Public PropertiesChangedChangeAll As Boolean
        Public CallbackChangedChanged As Action
        Public PropertiesChangedReset As String() = {}
        Public CallbackChangedReset As Action
    End Class

    ''' <summary>
    ''' Bit flags tested with And. All = 255 sets every bit, so it matches all four kinds and any
    ''' kinds added later.
    ''' </summary>
    <Flags>
    Public Enum PropertyChangeTypes As Byte
        Add = 1
        Remove = 2
        Change = 4
        Reset = 8
        All = 255
    End Enum
#End Region

#Region " Periodic "
    ''' <summary>
    ''' Adds or sets a callback to refresh the model at the specified interval.
    ''' SEVERE PERFORMANCE DEGRADATION! Should only be used in development.
    ''' </summary>
    ''' <param name="Period"></param>
    ''' <param name="PropertyNames">Only raise changes for these properties. If not set - an empty array - then all properties are refreshed.</param>
    Public Sub RegisterPeriodic(ByVal Period As TimeSpan, ByVal ParamArray PropertyNames As String())
        ' A zero or negative period is rejected, because it would make the timer fire once or
        ' never. Registering on a disposed instance throws, so no timer is created that Dispose
        ' would never stop.
        If Period <= TimeSpan.Zero Then
            Throw New ArgumentOutOfRangeException(NameOf(Period), "Period must be greater than zero.")
        ElseIf Volatile.Read(Me.disposedValue) Then
            Throw New ObjectDisposedException(Me.GetType.FullName)
        End If

        Dim CapturedNames As String() = Nothing
        If Not PropertyNames Is Nothing AndAlso PropertyNames.Length > 0 Then
            ' The names are cloned so the caller cannot change which properties the timer raises
            ' by changing the array after this call.
            CapturedNames = DirectCast(PropertyNames.Clone, String())
        End If

        ' The timer fires on a thread-pool thread every Period, starting after one Period.
        ' RaiseChanged with no names refreshes all subclass properties; otherwise only the
        ' captured ones. Each tick still goes through FilterNonChanged, so only values that
        ' actually changed produce events.
        Dim Timer As New Threading.Timer(
            Sub(State As Object)
                ' Checked on every tick because a tick can already be running or queued when
                ' Dispose stops the timers.
                If Volatile.Read(Me.disposedValue) Then Return

                Try
                    If CapturedNames Is Nothing Then
                        Me.RaiseChanged()
                    Else
                        Me.RaiseChanged(CapturedNames)
                    End If
                Catch ex As Exception
                    ' Exceptions are traced and swallowed so that a failing handler cannot take
                    ' down the timer thread; the next tick runs as usual.
                    Trace.TraceWarning($"{Me.GetType.Name}: Periodic change notification failed. {ex}")
                End Try
            End Sub, Nothing, Period, Period)

        SyncLock PeriodicRegistrationsLock
            ' Keeping each timer in this list holds a reference to it, so it is not collected and
            ' stops firing only when Dispose disposes it.
            Me.PeriodicRegistrations.Add(Timer)
        End SyncLock
    End Sub

    Private ReadOnly PeriodicRegistrationsLock As New Object
    Private ReadOnly PeriodicRegistrations As New List(Of Threading.Timer)
#End Region

#Region " RaiseChanged "
    ''' <summary>
    ''' Raises the given names on every live instance of exactly this runtime type, this one
    ''' included. Derived or sibling subclasses do not match. Instances are collected under
    ''' InstancesLock and notified after the lock is released, so handlers that construct or dispose
    ''' models cannot deadlock against the registry.
    ''' </summary>
    Protected Sub RaiseChangedAll(ParamArray TheProperties As String())
        Dim QueuedInstances As New Queue(Of BaseDataInfo)
        SyncLock BaseDataInfo.InstancesLock
            For Each InstanceReference As WeakReference In BaseDataInfo.Instances
                Dim Instance = TryCast(InstanceReference.Target, BaseDataInfo)
                If Instance IsNot Nothing AndAlso Instance.GetType.Equals(Me.GetType) Then
                    QueuedInstances.Enqueue(Instance)
                End If
            Next
        End SyncLock

        Do While QueuedInstances.Any
            ' Each instance runs its own filter and coalescing path. An empty argument list means
            ' all of that instance's properties.
            QueuedInstances.Dequeue.RaiseChanged(TheProperties)
        Loop
    End Sub

    ''' <summary>
    ''' Notifies every live instance of any subclass with an empty property name. The single-string
    ''' call binds to the private overload, so the event is raised at once on the calling thread,
    ''' skipping filtering, coalescing and dispatcher marshalling.
    ''' </summary>
    Public Shared Sub TestRaiseChangedAll()
        Dim QueuedInstances As New Queue(Of BaseDataInfo)
        SyncLock BaseDataInfo.InstancesLock
            For Each InstanceReference As WeakReference In BaseDataInfo.Instances
                Dim Instance = TryCast(InstanceReference.Target, BaseDataInfo)
                If Instance IsNot Nothing Then
                    QueuedInstances.Enqueue(Instance)
                End If
            Next
        End SyncLock

        Do While QueuedInstances.Any
            QueuedInstances.Dequeue.RaiseChanged("")
        Loop
    End Sub

    ''' <summary>
    ''' Like TestRaiseChangedAll, but limited to instances that TryCast to TDataInfo, which includes
    ''' subclasses of TDataInfo.
    ''' </summary>
    Public Shared Sub TestRaiseChanged(Of TDataInfo As BaseDataInfo)()
        Dim QueuedInstances As New Queue(Of BaseDataInfo)
        SyncLock BaseDataInfo.InstancesLock
            For Each InstanceReference As WeakReference In BaseDataInfo.Instances
                Dim Instance = TryCast(InstanceReference.Target, TDataInfo)
                If Instance IsNot Nothing Then
                    QueuedInstances.Enqueue(Instance)
                End If
            Next
        End SyncLock

        Do While QueuedInstances.Any
            QueuedInstances.Dequeue.RaiseChanged("")
        Loop
    End Sub

    ''' <summary>
    ''' Returns the subset of names whose current getter value differs from the value cached at the
    ''' previous check, updating the cache as it goes. A property's first check always counts as
    ''' changed. Names in NoFilterProperties, names without a cache entry (such as "" or unknown
    ''' names) and getters that throw are always kept. When NoFilter is set the input is returned
    ''' unchanged. Example: a String property last seen as "a" is dropped while it still reads "a"
    ''' and kept once it reads "b", which becomes the new cached value.
    ''' </summary>
    Private Function FilterNonChanged(ByVal TheProperties As String()) As String()
        If Me.NoFilter Then Return TheProperties
        Dim NewPropList As New List(Of String)

        For Each PropName In TheProperties
            ' A Nothing name is treated as "", the all-properties name, which has no cache entry
            ' and is therefore kept.
            If PropName Is Nothing Then
                PropName = ""
            End If

            If Me.NoFilterProperties.Contains(PropName) Then
                NewPropList.Add(PropName)
            Else
                Dim CurrentValue As LastPropertyValue = Nothing

                If Me.LastPropertyValues.TryGetValue(PropName, CurrentValue) Then
                    If CurrentValue.IsString Then
                        Dim ReadValue As String
                        Try
                            ' The getter runs outside the per-property lock, so a slow or
                            ' re-entrant getter does not hold it. A throwing getter counts as
                            ' changed and leaves the cache untouched.
                            ReadValue = DirectCast(CurrentValue.PropertyInfo.GetValue(Me), String)
                        Catch
                            NewPropList.Add(PropName)
                            Continue For
                        End Try

                        ' The per-property lock makes the compare and the cache update one step,
                        ' so two threads checking the same property cannot both report a single
                        ' change or both miss one.
                        SyncLock CurrentValue.Lock
                            If CurrentValue.IsSet Then
                                ' Three cases count as a change: the value became Nothing, it
                                ' stopped being Nothing, or both are set and differ by ordinal
                                ' String.Equals. Nothing to Nothing counts as unchanged.
                                If ReadValue Is Nothing AndAlso CurrentValue.LastText IsNot Nothing Then
                                    NewPropList.Add(PropName)
                                ElseIf ReadValue IsNot Nothing AndAlso CurrentValue.LastText Is Nothing Then
                                    NewPropList.Add(PropName)
                                ElseIf ReadValue IsNot Nothing AndAlso CurrentValue.LastText IsNot Nothing AndAlso Not ReadValue.Equals(CurrentValue.LastText) Then
                                    NewPropList.Add(PropName)
                                End If

                                CurrentValue.LastText = ReadValue
                            Else
                                CurrentValue.LastText = ReadValue
                                CurrentValue.IsSet = True

                                NewPropList.Add(PropName)
                            End If
                        End SyncLock
                    ElseIf CurrentValue.IsValueType Then
                        Dim ReadValue As ValueType
                        Try
                            ' A value-type getter result is boxed. A Nullable with no value comes
                            ' back as Nothing, which the null cases below handle.
                            ReadValue = CType(CurrentValue.PropertyInfo.GetValue(Me), ValueType)
                        Catch
                            NewPropList.Add(PropName)
                            Continue For
                        End Try

                        SyncLock CurrentValue.Lock
                            If CurrentValue.IsSet Then
                                If ReadValue Is Nothing AndAlso CurrentValue.LastValue IsNot Nothing Then
                                    NewPropList.Add(PropName)
                                ElseIf ReadValue IsNot Nothing AndAlso CurrentValue.LastValue Is Nothing Then
                                    NewPropList.Add(PropName)
                                ElseIf ReadValue IsNot Nothing AndAlso CurrentValue.LastValue IsNot Nothing AndAlso Not ReadValue.Equals(CurrentValue.LastValue) Then
                                    NewPropList.Add(PropName)
                                End If

                                CurrentValue.LastValue = ReadValue
                            Else
                                CurrentValue.LastValue = ReadValue
                                CurrentValue.IsSet = True

                                NewPropList.Add(PropName)
                            End If
                        End SyncLock
                    ElseIf CurrentValue.IsIEnumerable Then
                        Dim ReadValue As Object

                        Try
                            ReadValue = CurrentValue.PropertyInfo.GetValue(Me)
                        Catch
                            NewPropList.Add(PropName)
                            Continue For
                        End Try

                        SyncLock CurrentValue.Lock
                            If CurrentValue.IsSet Then
                                If ReadValue Is Nothing AndAlso CurrentValue.LastObject IsNot Nothing Then
                                    NewPropList.Add(PropName)
                                ElseIf ReadValue IsNot Nothing AndAlso CurrentValue.LastObject Is Nothing Then
                                    NewPropList.Add(PropName)
                                ElseIf ReadValue IsNot Nothing AndAlso CurrentValue.LastObject IsNot Nothing AndAlso CType(CurrentValue.EnumerableSequenceEqual.Invoke(Nothing, {ReadValue, CurrentValue.LastObject}), Boolean) = False Then
                                    NewPropList.Add(PropName)
                                End If

                                CurrentValue.LastObject = ReadValue
                            Else
                                CurrentValue.LastObject = ReadValue
                                CurrentValue.IsSet = True

                                NewPropList.Add(PropName)
                            End If
                        End SyncLock
                    Else
                        ' With NoFilterReferenceTypes, plain reference-type properties skip the
                        ' getter entirely and always count as changed.
                        If Me.NoFilterReferenceTypes Then
                            NewPropList.Add(PropName)
                        Else
                            Dim ReadValue As Object

                            Try
                                ReadValue = CurrentValue.PropertyInfo.GetValue(Me)
                            Catch
                                NewPropList.Add(PropName)
                                Continue For
                            End Try

                            SyncLock CurrentValue.Lock
                                If CurrentValue.IsSet Then
                                    If ReadValue Is Nothing AndAlso CurrentValue.LastObject IsNot Nothing Then
                                        NewPropList.Add(PropName)
                                    ElseIf ReadValue IsNot Nothing AndAlso CurrentValue.LastObject Is Nothing Then
                                        NewPropList.Add(PropName)
                                    ElseIf ReadValue IsNot Nothing AndAlso CurrentValue.LastObject IsNot Nothing AndAlso Not ReadValue Is CurrentValue.LastObject Then
                                        NewPropList.Add(PropName)
                                    End If

                                    CurrentValue.LastObject = ReadValue
                                Else
                                    CurrentValue.LastObject = ReadValue
                                    CurrentValue.IsSet = True

                                    NewPropList.Add(PropName)
                                End If
                            End SyncLock
                        End If
                    End If
                Else
                    ' Names without a cache entry cannot be compared, so they always pass.
                    NewPropList.Add(PropName)
                End If
            End If
        Next

        Return NewPropList.ToArray
    End Function

    ''' <summary>
    ''' When True, RaiseChanged schedules the drain through ChangedPropertiesAction instead of
    ''' raising immediately, so bursts of changes merge into one batch of events.
    ''' </summary>
    Public Property CoalescePropertyChanges As Boolean

    ''' <summary>
    ''' Replaces the coalescing action with one using the given delay and optional maximum delay. A
    ''' maximum below the delay is rejected; for example, DelayMS 200 with MaximumDelayMS 100
    ''' throws, while 200 with 500 is accepted. The default action uses 100 and 500.
    ''' </summary>
    Public Sub SetCoalescePropertyChangeTiming(ByVal DelayMS As Integer, Optional ByVal MaximumDelayMS As Integer? = Nothing)
        If (Not MaximumDelayMS Is Nothing) AndAlso MaximumDelayMS.Value < DelayMS Then Throw New ArgumentOutOfRangeException(NameOf(MaximumDelayMS), "Maximum delay cannot be less than delay.")
        Me.ChangedPropertiesAction = New Actions.RepeatableAction(AddressOf Me.RaiseChangedDelayed, DelayMS, MaximumDelayMS)
    End Sub

    ''' <summary>
    ''' Main entry point for raising changes. No names means every subclass property. Names are
    ''' filtered against the value cache, merged into the pending set, and drained either now or
    ''' through the coalescing action. Pending names left over from an earlier call also count
    ''' toward AnyChanged, so a call whose own names were all filtered out can still trigger a
    ''' drain.
    ''' </summary>
    Protected Friend Sub RaiseChanged(ParamArray TheProperties As String())
        If TheProperties Is Nothing OrElse TheProperties.Length = 0 Then
            TheProperties = Me.AllProperties.Select(Function(PI) PI.Name).ToArray
        End If

        TheProperties = Me.FilterNonChanged(TheProperties)

        Dim AnyChanged As Boolean

        SyncLock Me.ChangedPropertiesLock
            ' Union removes duplicates with the default case-sensitive comparer, so a name queued
            ' twice before a drain is raised once.
            Me.ChangedProperties = Me.ChangedProperties.Union(TheProperties).ToArray
            AnyChanged = Me.ChangedProperties.Any
        End SyncLock

        If Not AnyChanged Then Exit Sub

        If Me.CoalescePropertyChanges Then
            Me.ChangedPropertiesAction.CallDelayed()
        Else
            Me.RaiseChangedDelayed()
        End If
    End Sub

    ''' <summary>
    ''' Explicit interface implementation that sends external change requests through the same
    ''' filter and coalescing path.
    ''' </summary>
    Private Sub IPropertyChangeTarget_RaiseChanged(ByVal TheProperties As String()) Implements IPropertyChangeTarget.RaiseChanged
        Me.RaiseChanged(TheProperties)
    End Sub

    'Every change should cause this to get hit once. However, since it's
    'possible that PropertyName is not in the Monitored, this won't be called.
    Private Sub RaiseChangedAll()
        SyncLock Me.ChangedPropertiesLock
            Me.ChangedProperties = Me.ChangedProperties.Union({""}).ToArray
        End SyncLock

        If Me.CoalescePropertyChanges Then
            Me.ChangedPropertiesAction.CallDelayed()
        Else
            Me.RaiseChangedDelayed()
        End If
    End Sub

    ''' <summary>
    ''' Drains the pending set and raises one PropertyChanged per name. When marshalling is required
    ''' and the current thread needs it, it re-queues itself on the dispatcher and returns without
    ''' clearing anything, so the dispatched call drains everything pending by then, including names
    ''' added in between.
    ''' </summary>
    Private Sub RaiseChangedDelayed()
        Dim ThePropertiesToRaise As IEnumerable(Of String)
        SyncLock Me.ChangedPropertiesLock
            ' Cheap early exit under the lock, so a scheduled or dispatched drain with nothing
            ' pending does not touch the dispatcher.
            If Not Me.ChangedProperties.Any Then Exit Sub
        End SyncLock

        If Me.RequireMarshalToUiThread AndAlso Me.Dispatcher.NeedsMarshalling Then
            Me.Dispatcher.Enqueue($"{Me.GetType.Name} (DataInfo) update",
                Sub()
                    Me.RaiseChangedDelayed()
                End Sub)
            Exit Sub
        End If

        ' The snapshot and the clear happen under one lock, so a name queued by another thread
        ' goes either into this batch or into the next one, and is never lost or raised twice.
        SyncLock Me.ChangedPropertiesLock
            ThePropertiesToRaise = Me.ChangedProperties.ToArray
            Me.ChangedProperties = {}
        End SyncLock

        ' Events are raised outside the lock. A handler that calls RaiseChanged only adds to the
        ' fresh pending set, which a later drain picks up.
        For Each PropertyName In ThePropertiesToRaise
            Dim SW As Stopwatch = Nothing

            If BaseDataInfo.MaintainStatistics Then
                SW = Stopwatch.StartNew
            End If

            ' A single String argument binds to the private one-name overload, which raises the
            ' event directly and does not re-enter this queue.
            Me.RaiseChanged(PropertyName)

            If BaseDataInfo.MaintainStatistics Then
                SW.Stop()

                ' Statistics are shared across all instances and keyed as "TypeName >
                ' PropertyName", with an empty name giving "TypeName > ". Each raise adds its
                ' elapsed handler time in milliseconds and increments the count, so DelayMS
                ' divided by Count gives the average handler time for that property.
                SyncLock BaseDataInfo.RaiseDelayLock
                    Dim RaiseKey = $"{Me.CurrentType.Name} > {PropertyName}"

                    Dim RaiseStats As RaiseDelayStatistics = Nothing
                    If Not BaseDataInfo.RaiseDelayStatisticsByKey.TryGetValue(RaiseKey, RaiseStats) Then
                        RaiseStats = New RaiseDelayStatistics
                        BaseDataInfo.RaiseDelayStatisticsByKey(RaiseKey) = RaiseStats
                    End If

                    RaiseStats.DelayMS += SW.ElapsedMilliseconds
                    RaiseStats.Count += 1
                End SyncLock
            End If
        Next
    End Sub
    ''' <summary>
    ''' Names waiting to be raised, replaced (never mutated) under ChangedPropertiesLock.
    ''' </summary>
    Private ChangedProperties As IEnumerable(Of String) = {}
    Private ChangedPropertiesLock As New Object
    ''' <summary>
    ''' Default coalescing action with a delay of 100 and a maximum of 500, used when
    ''' CoalescePropertyChanges is on and SetCoalescePropertyChangeTiming was never called.
    ''' </summary>
    Private ChangedPropertiesAction As New Actions.RepeatableAction(AddressOf Me.RaiseChangedDelayed, 100, 500)

    Private Shared InstancesLock As New Object
    ''' <summary>
    ''' Shared weak registry of live instances, used by the RaiseChangedAll and Test helpers. It is
    ''' guarded by InstancesLock.
    ''' </summary>
    Private Shared Instances As New List(Of WeakReference)(1)

    ''' <summary>
    ''' Kept so that Dispose can remove exactly this entry from the shared registry.
    ''' </summary>
    Private InstanceReference As WeakReference

    Public Shared ThrottledUpdateCount As Long
#End Region

#Region " INotifyPropertyChanged "
    ''' <summary>
    ''' Raised with a single property name, or with an empty name meaning all properties. It may
    ''' arrive on a timer, store or dispatcher thread, depending on which path triggered the drain.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Final step for one name. The disposed flag is read again after the OnPropertyChanged
    ''' override and tracing, because Dispose can run on another thread in the meantime; a handler
    ''' can also dispose the model. An override returning True suppresses the event completely.
    ''' </summary>
    Private Sub RaiseChanged(ByVal TheProperty As String)
        If Volatile.Read(Me.disposedValue) Then Return
        If Me.OnPropertyChanged(TheProperty) Then Exit Sub

        If Me.PropertyChangeTracing Then
            System.Diagnostics.Trace.TraceInformation($"{Me.GetType.Name}: Property Change: { If(TheProperty = "", "[ALL]", TheProperty)} (DataInfo) update")
        End If

        If Volatile.Read(Me.disposedValue) Then Return

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(TheProperty))
    End Sub

    ''' <summary>
    ''' Override to ignore added or changed items of a watched type. Removals are never filtered. A
    ''' filtered item also makes the type walk continue to the base types, where IsFiltered is
    ''' called again for any registered base.
    ''' </summary>
    Protected Overridable Function IsFiltered(ByVal TheItem As IStorable) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Second filter for changes only. A change is processed only when neither IsFiltered(new item)
    ''' nor this returns True.
    ''' </summary>
    Protected Overridable Function IsFilteredChanged(ByVal TheOldItem As IStorable, ByVal TheNewItem As IStorable) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Overrides the normal property changed mechanism. Return true to prevent calling the default logic, false to allow normal logic.
    ''' </summary>
    ''' <param name="PropertyName">Empty means all are typed.</param>
    ''' <returns></returns>
    Protected Overridable Function OnPropertyChanged(ByVal PropertyName As String) As Boolean
        ' Called for each name just before PropertyChanged is raised, on whatever thread performs
        ' the drain.
        Return False
    End Function
#End Region

#Region " Store Events "
    ''' <summary>
    ''' Causes the model to be cleared and rebuilt.
    ''' </summary>
    ''' <remarks>
    ''' If a specific subtype was re-added, it will be reset and recreated
    ''' </remarks>
    Private Sub StoreValue_ItemAdded(ByVal TheItem As IStorable, ByVal TheStoredType As Type)
        If Me.Store Is Nothing Then Exit Sub

        ' Tracing applies to every stored type when StoreTracingType is Nothing, otherwise only to
        ' that exact type.
        If Me.StoreTracingValue AndAlso
                ((Me.StoreTracingType Is Nothing) OrElse Me.StoreTracingType.Equals(TheStoredType)) Then

            Using Me.Store.UsingLockContext()
                If Me.Store.IsInStore(TheItem) Then
                    Dim OwningParent = Me.Store.GetParent(TheItem)
                    System.Diagnostics.Trace.TraceInformation($"{Me.GetType.Name} ({System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Me)}): Item added '{TheStoredType.Name}' (Parent={OwningParent?.GetType.Name}).")
                    If Not Me.StoreTracingOnAdd Is Nothing Then Me.StoreTracingOnAdd.Invoke(TheItem)
                Else
                    System.Diagnostics.Trace.TraceInformation($"{Me.GetType.Name} ({System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Me)}): Item added '{TheStoredType.Name}' (NOT IN STORE).")
                    If Not Me.StoreTracingOnAdd Is Nothing Then Me.StoreTracingOnAdd.Invoke(TheItem)
                End If
            End Using
        End If

        Dim IsWatchType As Boolean = False
        Dim IsFilteredType As Boolean = False
        Dim ChangedProperties As String() = Nothing
        Dim Callback As Action = Nothing
        Dim ChangedPropertiesAll As Boolean = False
        ' The lookup, IsFiltered and OnItemAdded run while the store lock is held, so overrides
        ' see the store in a consistent state. Raising events and callbacks runs after the lock is
        ' released.
        Using Me.Store.UsingLockContext
            Dim TypeToWatch = TheItem.GetType
            Dim TypePayload As WatchType = Nothing

            ' Walks from the runtime type up to Object. For example, an item of type Derived with
            ' only Base registered misses on Derived and matches on Base. The first unfiltered
            ' match stops the walk.
            Do
                If Me.WatchTypes.TryGetValue(TypeToWatch, TypePayload) Then
                    If Not Me.IsFiltered(TheItem) Then
                        IsWatchType = True
                        ChangedProperties = TypePayload.PropertiesChangedAdd
                        ChangedPropertiesAll = TypePayload.PropertiesChangedAddAll
                        Callback = TypePayload.CallbackChangedAdd

                        Me.OnItemAdded(TheItem)

                        If Me.ChangeTracing Then
                            Trace.TraceInformation($"[I:{Me.ChangeTracingIndex}, C:{Me.ChangeTracingCount}]: {Me.GetType.Name}: Added {TypeToWatch.Name} (Properties: {ChangedProperties?.Length}, IsAll: {ChangedPropertiesAll})")
                            Threading.Interlocked.Increment(Me.ChangeTracingCount)
                        End If

                        Exit Do
                    Else
                        IsFilteredType = True

                        If Me.FilteredTracing Then
                            Trace.TraceInformation($"[I:{Me.ChangeTracingIndex}, C:{Me.ChangeTracingCount}]: {Me.GetType.Name}: [FILTERED] Added {TypeToWatch.Name}")
                            Threading.Interlocked.Increment(Me.ChangeTracingCount)
                        End If
                    End If
                End If

                TypeToWatch = TypeToWatch.BaseType
            Loop While Not TypeToWatch Is Nothing
        End Using

        If IsWatchType Then
            Me.AddHistory(TheStoredType.Name, HistoryActions.AddedWatching, ChangedProperties)

            If Not ChangedProperties Is Nothing AndAlso ChangedProperties.Any Then
                ' With All registered and NoFilter on, one empty-name event replaces per-property
                ' events. Otherwise the names go through RaiseChanged, where unchanged values are
                ' filtered out.
                If ChangedPropertiesAll AndAlso Me.NoFilter Then
                    Me.RaiseChangedAll()
                Else
                    Me.RaiseChanged(ChangedProperties)
                End If
            End If

            ' The callback runs after the property notifications are queued, on the thread that
            ' delivered the store message.
            If Not Callback Is Nothing Then Callback()
        Else
            If IsFilteredType Then
                Me.AddHistory(TheStoredType.Name, HistoryActions.AddedFiltered)
            Else
                Me.AddHistory(TheStoredType.Name, HistoryActions.AddedNotWatching)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called under the store lock for each unfiltered watched addition, before any property
    ''' notifications.
    ''' </summary>
    Protected Overridable Sub OnItemAdded(ByVal TheItem As IStorable)

    End Sub

    ''' <summary>
    ''' Same flow as the add worker, using the Change registration. The item's new runtime type
    ''' picks the watch type, and both filter overrides must pass before the change counts as
    ''' watched.
    ''' </summary>
    Private Sub StoreValue_ItemChanged(ByVal TheOldItem As IStorable, ByVal TheNewItem As IStorable, ByVal TheStoredType As Type)
        If Me.Store Is Nothing Then Exit Sub

        If Me.StoreTracingValue AndAlso
                ((Me.StoreTracingType Is Nothing) OrElse Me.StoreTracingType.Equals(TheStoredType)) Then

            Using Me.Store.UsingLockContext
                If Me.Store.IsInStore(TheNewItem) Then
                    Dim OwningParent = Me.Store.GetParent(TheNewItem)
                    System.Diagnostics.Trace.TraceInformation($"{Me.GetType.Name} ({System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Me)}): Item changed '{TheStoredType.Name}' (Parent={OwningParent?.GetType.Name}).")
                    If Not Me.StoreTracingOnChanged Is Nothing Then Me.StoreTracingOnChanged.Invoke(TheOldItem, TheNewItem)
                Else
                    System.Diagnostics.Trace.TraceInformation($"{Me.GetType.Name} ({System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Me)}): Item changed '{TheStoredType.Name}' (NOT IN STORE).")
                    If Not Me.StoreTracingOnChanged Is Nothing Then Me.StoreTracingOnChanged.Invoke(TheOldItem, TheNewItem)
                End If
            End Using
        End If

        Dim IsWatchType As Boolean = False
        Dim IsFilteredType As Boolean = False
        Dim ChangedProperties As String() = Nothing
        Dim Callback As Action = Nothing
        Dim ChangedPropertiesAll As Boolean = False
        Using Me.Store.UsingLockContext
            Dim TypeToWatch = TheNewItem.GetType
            Dim TypePayload As WatchType = Nothing

            Do
                If Me.WatchTypes.TryGetValue(TypeToWatch, TypePayload) Then
                    If (Not Me.IsFiltered(TheNewItem)) AndAlso (Not Me.IsFilteredChanged(TheOldItem, TheNewItem)) Then
                        IsWatchType = True
                        ChangedProperties = TypePayload.PropertiesChangedChange
                        ChangedPropertiesAll = TypePayload.PropertiesChangedChangeAll
                        Callback = TypePayload.CallbackChangedChanged

                        Me.OnItemChanged(TheOldItem, TheNewItem)

                        If Me.ChangeTracing Then
                            Trace.TraceInformation($"[I:{Me.ChangeTracingIndex}, C:{Me.ChangeTracingCount}]: {Me.GetType.Name}: Changed {TypeToWatch.Name} (Properties: {ChangedProperties?.Length}, IsAll: {ChangedPropertiesAll})")
                            Threading.Interlocked.Increment(Me.ChangeTracingCount)
                        End If

                        Exit Do
                    Else
                        IsFilteredType = True

                        If Me.FilteredTracing Then
                            Trace.TraceInformation($"[I:{Me.ChangeTracingIndex}, C:{Me.ChangeTracingCount}]: {Me.GetType.Name}: [FILTERED] Changed {TypeToWatch.Name}")
                            Threading.Interlocked.Increment(Me.ChangeTracingCount)
                        End If
                    End If
                End If

                TypeToWatch = TypeToWatch.BaseType
            Loop While Not TypeToWatch Is Nothing
        End Using

        If IsWatchType Then
            Me.AddHistory(TheStoredType.Name, HistoryActions.ChangedWatching, ChangedProperties)

            If Not ChangedProperties Is Nothing AndAlso ChangedProperties.Any Then
                If ChangedPropertiesAll AndAlso Me.NoFilter Then
                    Me.RaiseChangedAll()
                Else
                    Me.RaiseChanged(ChangedProperties)
                End If
            End If

            If Not Callback Is Nothing Then Callback()
        Else
            If IsFilteredType Then
                Me.AddHistory(TheStoredType.Name, HistoryActions.ChangedFiltered)
            Else
                Me.AddHistory(TheStoredType.Name, HistoryActions.ChangedNotWatching)
            End If
        End If
    End Sub

    Protected Overridable Sub OnItemChanged(ByVal TheOldItem As IStorable, ByVal TheNewItem As IStorable)

    End Sub

    ''' <summary>
    ''' Same flow as the add worker, using the Remove registration. There is no filtering, so any
    ''' removed item whose type or base type is registered counts as watched.
    ''' </summary>
    Private Sub StoreValue_ItemRemoved(ByVal TheItem As IStorable, ByVal TheParent As IStorable, ByVal TheStoredType As Type)
        If Me.Store Is Nothing Then Exit Sub

        If Me.StoreTracingValue AndAlso
                ((Me.StoreTracingType Is Nothing) OrElse Me.StoreTracingType.Equals(TheStoredType)) Then

            System.Diagnostics.Trace.TraceInformation($"{Me.GetType.Name} ({System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Me)}): Item removed '{TheStoredType.Name}'.")
            If Not Me.StoreTracingOnRemove Is Nothing Then Me.StoreTracingOnRemove.Invoke(TheItem)
        End If

        Dim IsWatchType As Boolean = False
        Dim ChangedProperties As String() = Nothing
        Dim Callback As Action = Nothing
        Dim ChangedPropertiesAll As Boolean = False
        Using Me.Store.UsingLockContext
            Dim TypeToWatch = TheItem.GetType
            Dim TypePayload As WatchType = Nothing

            Do
                If Me.WatchTypes.TryGetValue(TypeToWatch, TypePayload) Then
                    IsWatchType = True
                    ChangedProperties = TypePayload.PropertiesChangedRemove
                    ChangedPropertiesAll = TypePayload.PropertiesChangedRemoveAll
                    Callback = TypePayload.CallbackChangedRemove

                    Me.OnItemRemoved(TheItem)

                    If Me.ChangeTracing Then
                        Trace.TraceInformation($"[I:{Me.ChangeTracingIndex}, C:{Me.ChangeTracingCount}]: {Me.GetType.Name}: Removed {TypeToWatch.Name} (Properties: {ChangedProperties?.Length}, IsAll: {ChangedPropertiesAll})")
                        Threading.Interlocked.Increment(Me.ChangeTracingCount)
                    End If

                    Exit Do
                End If

                TypeToWatch = TypeToWatch.BaseType
            Loop While Not TypeToWatch Is Nothing
        End Using

        If IsWatchType Then
            Me.AddHistory(TheStoredType.Name, HistoryActions.RemovedWatching, ChangedProperties)
            If Not ChangedProperties Is Nothing AndAlso ChangedProperties.Any Then
                If ChangedPropertiesAll AndAlso Me.NoFilter Then
                    Me.RaiseChangedAll()
                Else
                    Me.RaiseChanged(ChangedProperties)
                End If
            End If

            If Not Callback Is Nothing Then Callback()
        Else
            Me.AddHistory(TheStoredType.Name, HistoryActions.RemovedNotWatching)
        End If
    End Sub

    ''' <summary>
    ''' Called under the store lock for each watched removal, before any property notifications.
    ''' </summary>
    Protected Overridable Sub OnItemRemoved(ByVal TheItem As IStorable)

    End Sub

    ''' <summary>
    ''' Runs OnStoreReset first so a subclass can rebuild its state before notifications go out. It
    ''' then raises the union of every watch type's Reset names with duplicates removed, and finally
    ''' invokes each watch type's Reset callback. A callback registered for several types therefore
    ''' runs once per type.
    ''' </summary>
    Private Sub StoreValue_StoreReset()
        If Me.Store Is Nothing Then Exit Sub

        If Me.StoreTracingValue Then
            System.Diagnostics.Trace.TraceInformation($"{Me.GetType.Name} ({System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(Me)}): Store rest.")
        End If

        OnStoreReset()

        ' SelectMany flattens the per-type Reset arrays. Types registered without Reset contribute
        ' empty arrays, so this is never Nothing.
        Dim PropertiesToBeReset = Me.WatchTypes.Values.SelectMany(Function(WT) WT.PropertiesChangedReset, Function(WT, P) P).ToArray
        Dim EventsToRaise = Me.WatchTypes.Values.Select(Function(WT) WT.CallbackChangedReset).ToArray

        Me.AddHistory("[All]", HistoryActions.Reset, PropertiesToBeReset)

        If Me.ChangeTracing Then
            Trace.TraceInformation($"[I:{Me.ChangeTracingIndex}, C:{Me.ChangeTracingCount}]: {Me.GetType.Name}: RESET (Properties: {PropertiesToBeReset.Count})")
            Threading.Interlocked.Increment(Me.ChangeTracingCount)
        End If

        If (Not PropertiesToBeReset Is Nothing) AndAlso PropertiesToBeReset.Any Then
            ' Distinct uses the default case-sensitive comparer. The result still passes through
            ' FilterNonChanged inside RaiseChanged.
            PropertiesToBeReset = PropertiesToBeReset.Distinct.ToArray
            Me.RaiseChanged(PropertiesToBeReset)
        End If

        If (Not EventsToRaise Is Nothing) AndAlso EventsToRaise.Any Then
            For Each EventToRaise In EventsToRaise
                ' Types that registered no Reset callback yield Nothing and are skipped.
                If Not EventToRaise Is Nothing Then EventToRaise()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Called before any reset notifications and outside the store lock.
    ''' </summary>
    Protected Overridable Sub OnStoreReset()

    End Sub
#End Region

#Region " Store Event Commands "
    ''' <summary>
    ''' Listener entry points: each one drops the message while frozen, then unpacks the message
    ''' arguments into the worker overload.
    ''' </summary>
    Private Sub StoreValue_ItemAdded(ByVal e As Store.ItemAddedMessageArgs)
        If Me.IsFrozenValue Then Exit Sub

        Me.StoreValue_ItemAdded(e.Item, e.StoredType)
    End Sub

    Private Sub StoreValue_ItemChanged(ByVal e As Store.ItemChangedMessageArgs)
        If Me.IsFrozenValue Then Exit Sub
        ' Metadata-only changes are dropped here unless TriggerOnOnlyMetadataChanges is set, so
        ' none of the change processing runs for them.
        If (Not Me.TriggerOnOnlyMetadataChanges) AndAlso e.OnlyMetadataChanged Then Exit Sub

        Me.StoreValue_ItemChanged(e.OldItem, e.NewItem, e.StoredType)
    End Sub

    Private Sub StoreValue_ItemRemoved(ByVal e As Store.ItemRemovedMessageArgs)
        If Me.IsFrozenValue Then Exit Sub

        Me.StoreValue_ItemRemoved(e.Item, e.Parent, e.StoredType)
    End Sub

    Private Sub StoreValue_StoreReset(ByVal e As Store.StoreResetMessageArgs)
        If Me.IsFrozenValue Then Exit Sub

        Me.StoreValue_StoreReset()
    End Sub
#End Region

#Region " Freeze "
    ''' <summary>
    ''' Messages that arrive while frozen are discarded, not buffered.
    ''' </summary>
    Public Overridable Sub Freeze()
        Me.IsFrozenValue = True
    End Sub

    ''' <summary>
    ''' Catches up after a freeze by raising all subclass properties. Through FilterNonChanged this
    ''' raises only those whose values differ from the cache, unless NoFilter is on.
    ''' </summary>
    Public Overridable Sub Thaw()
        Me.IsFrozenValue = False
        Me.RaiseChanged()
    End Sub
#End Region

#Region " Properties Changed Target "
    ''' <summary>
    ''' Register for the property to raise the value - or its dependents when 
    ''' that value is fetched from a cache or other secondary value provider.
    ''' </summary>
    ''' <param name="PropertyName"></param>
    ''' <param name="ValueProviders"></param>
    Protected Sub RegisterValueProviders(ByVal PropertyName As String, ByVal ParamArray ValueProviders As IValueProvider())
        ' Passes an empty dependent list, so only PropertyName is raised when a provider changes.
        Me.RegisterValueProviders(PropertyName, {}, ValueProviders)
    End Sub

    ''' <summary>
    ''' Register for the property to raise the value - or its dependents when 
    ''' that value is fetched from a cache or other secondary value provider.
    ''' </summary>
    ''' <param name="PropertyName"></param>
    ''' <param name="ValueProviders"></param>
    Protected Sub RegisterValueProviders(ByVal PropertyName As String, ByVal DependentPropertyNames As String(), ByVal ParamArray ValueProviders As IValueProvider())
        SyncLock Me.ValueProvidersLock
            Dim CurrentValueProviders As IValueProvider() = Nothing

            If Not Me.ValueProvidersByProperty.TryGetValue(PropertyName, CurrentValueProviders) Then CurrentValueProviders = {}

            ' Union keeps earlier providers first and drops repeats, which fixes the order
            ' GetValue searches in.
            CurrentValueProviders = CurrentValueProviders.Union(ValueProviders).ToArray

            Me.ValueProvidersByProperty(PropertyName) = CurrentValueProviders

            Dim NewChangedAttribute As String() = {PropertyName}
            If Not DependentPropertyNames Is Nothing Then
                NewChangedAttribute = NewChangedAttribute.Union(DependentPropertyNames).ToArray
            End If

            For Each ValueProvider In ValueProviders
                Dim ExistingNames As String() = Nothing
                ' A provider already known to this instance gets its names merged, and its handler
                ' is attached only on first sight, so one provider change produces one
                ' notification.
                If Me.ValueProviders.TryGetValue(ValueProvider, ExistingNames) Then
                    Me.ValueProviders(ValueProvider) = ExistingNames.Union(NewChangedAttribute).ToArray
                Else
                    Me.ValueProviders.Add(ValueProvider, NewChangedAttribute)

                    AddHandler ValueProvider.ValueChanged, AddressOf Me.ValueProvider_ValueChanged
                End If
            Next
        End SyncLock

        For Each ValueProvider In ValueProviders
            ValueProvider.Registered(Me, PropertyName, DependentPropertyNames)
        Next
    End Sub

    ''' <summary>
    ''' Returns the value of the first provider registered for the property that reports HasValue,
    ''' in registration order. It returns Nothing, which is the default for T, when the property has
    ''' no providers or none has a value. DirectCast throws if the stored value is not of type T;
    ''' for value types the boxed value must be exactly T.
    ''' </summary>
    Public Function GetValue(Of T)(ByVal PropertyName As String) As T
        SyncLock Me.ValueProvidersLock
            Dim CurrentValueProviders As IValueProvider() = Nothing
            If Not Me.ValueProvidersByProperty.TryGetValue(PropertyName, CurrentValueProviders) Then
                Return Nothing
            Else
                For Each ValueProvider In CurrentValueProviders
                    If ValueProvider.HasValue Then
                        Return DirectCast(ValueProvider.Value, T)
                    End If
                Next

                Return Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Handler attached to each provider's ValueChanged. The names are looked up under the lock and
    ''' raised after it is released. A provider unknown here, including any after Dispose has
    ''' cleared the maps, is ignored.
    ''' </summary>
    Public Sub ValueProvider_ValueChanged(ByVal Sender As IValueProvider)
        Dim ChangedPropertyNames As String() = Nothing

        SyncLock Me.ValueProvidersLock
            If Not Me.ValueProviders.TryGetValue(Sender, ChangedPropertyNames) Then Exit Sub
        End SyncLock

        Me.RaiseChanged(ChangedPropertyNames)
    End Sub
    Private ValueProvidersByProperty As New Dictionary(Of String, IValueProvider())
    Private ValueProviders As New Dictionary(Of IValueProvider, String())
    Private ValueProvidersLock As New Object
#End Region

#Region " Change Events "
    'Maintained with a 'use last' strategy. If multiple items make
    'changes, whatever happened last is found here.
    Public Enum HistoryActions
        'Contained in a watched type
        AddedWatching

        'Contained in WatchType but filtered out 
        AddedFiltered

        'Not a watch type or base of a watch type
        AddedNotWatching

        RemovedWatching
        RemovedNotWatching

        'Contained in a watched type
        ChangedWatching

        'Contained in WatchType but filtered out
        ChangedFiltered

        'Not a watch type or base of a watch type
        ChangedNotWatching

        Reset
    End Enum

    ''' <summary>
    ''' One history entry. Properties is the comma-joined name list, or Nothing when none was given.
    ''' </summary>
    <DebuggerDisplay("{TypeName} - {Action} ({Properties})")>
    Public Class HistoryItem
        Public TypeName As String
        Public Action As HistoryActions
        Public Properties As String
        Public Time As Date
    End Class

    Private MaintainHistoryValue As Boolean = False
    ''' <summary>
    ''' Turning history on starts an empty queue and turning it off discards the queue, so toggling
    ''' it clears all recorded entries.
    ''' </summary>
    Public Property MaintainHistory As Boolean
        Get
            Return Me.MaintainHistoryValue
        End Get
        Set(ByVal value As Boolean)
            SyncLock Me.HistoryLock
                Me.MaintainHistoryValue = value

                If value Then
                    Me.HistoryValue = New Queue(Of HistoryItem)
                Else
                    Me.HistoryValue = Nothing
                End If
            End SyncLock
        End Set
    End Property

    Private HistoryValue As Queue(Of HistoryItem)
    Private HistoryDepthValue As Integer = 100
    ''' <summary>
    ''' Applied on the next AddHistory. Lowering it does not trim the queue until another entry is
    ''' added.
    ''' </summary>
    Public Property HistoryDepth As Integer
        Get
            Return Me.HistoryDepthValue
        End Get
        Set(ByVal value As Integer)
            Me.HistoryDepthValue = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the live queue itself, not a copy, or Nothing while history is off.
    ''' </summary>
    Public ReadOnly Property History As IEnumerable(Of HistoryItem)
        Get
            Return Me.HistoryValue
        End Get
    End Property
    Private HistoryLock As New Object
    ''' <summary>
    ''' Appends one entry and then drops the oldest entries until the count is at most HistoryDepth.
    ''' With the default depth of 100, the 101st entry evicts the first. The flag is checked once
    ''' without the lock as a cheap exit and the queue is checked again under the lock, because
    ''' MaintainHistory can be switched off in between.
    ''' </summary>
    Private Sub AddHistory(ByVal TypeName As String, ByVal Action As HistoryActions, Optional ByVal Properties As IEnumerable(Of String) = Nothing)
        If Not Me.MaintainHistoryValue Then Exit Sub

        SyncLock Me.HistoryLock
            If Me.HistoryValue Is Nothing Then Exit Sub

            Dim NewHistoryItem = New HistoryItem With {.TypeName = TypeName, .Action = Action, .Time = Now}

            If Not Properties Is Nothing Then
                NewHistoryItem.Properties = String.Join(", ", Properties)
            End If

            Me.HistoryValue.Enqueue(NewHistoryItem)

            Do While Me.HistoryValue.Count > Me.HistoryDepthValue
                Me.HistoryValue.Dequeue()
            Loop
        End SyncLock
    End Sub

    Private StoreTracingValue As Boolean = False
    Public Property StoreTracing As Boolean
        Get
            Return Me.StoreTracingValue
        End Get
        Set(ByVal value As Boolean)
            Me.StoreTracingValue = value
        End Set
    End Property

    ''' <summary>
    ''' Limits store tracing to one exact stored type; Nothing traces every type.
    ''' </summary>
    Public Property StoreTracingType As Type
    ''' <summary>
    ''' Invoked with the old and new items after the trace line for a traced change.
    ''' </summary>
    Public Property StoreTracingOnChanged As Action(Of IStorable, IStorable)
    Public Property StoreTracingOnAdd As Action(Of IStorable)
    Public Property StoreTracingOnRemove As Action(Of IStorable)

    Public Property ChangeTracing As Boolean = False
    Public Property PropertyChangeTracing As Boolean = False
    Public Property FilteredTracing As Boolean = False
    ''' <summary>
    ''' Incremented with Interlocked after each traced watch match or filtered item, so trace lines
    ''' show a running count for this instance.
    ''' </summary>
    Protected ChangeTracingCount As Long
    Private Shared ChangeTracingIndexInitial As Long = 0
    Protected ChangeTracingIndex As Long

    ''' <summary>
    ''' Shared switch: when True, every drained property raise is timed and added to the shared
    ''' statistics.
    ''' </summary>
    Public Shared Property MaintainStatistics As Boolean

    Private Shared RaiseDelayLock As New Object
    ''' <summary>
    ''' Running totals for one "Type &gt; Property" key: total handler milliseconds and number of
    ''' raises.
    ''' </summary>
    Public Class RaiseDelayStatistics
        Public DelayMS As Long
        Public Count As Long
    End Class
    Private Shared RaiseDelayStatisticsByKey As New Generic.Dictionary(Of String, RaiseDelayStatistics)
    ''' <summary>
    ''' Started with the shared fields, so GetRaiseDelays can report how long the statistics have
    ''' been accumulating.
    ''' </summary>
    Private Shared RaiseDelayStart As Stopwatch = Stopwatch.StartNew()

    Private CurrentType As Type
#End Region

#Region " Change Management "
    ''' <summary>
    ''' Cached state for one subclass property. At most one of IsString, IsValueType or
    ''' IsIEnumerable is set; none set means identity comparison. IsSet stays False until the first
    ''' check, which always reports a change. Each entry has its own lock, so different properties
    ''' can be checked on different threads without blocking each other.
    ''' </summary>
    Private Class LastPropertyValue
        Public PropertyInfo As Reflection.PropertyInfo
        Public LastValue As ValueType
        Public LastText As String
        Public LastObject As Object

        Public IsValueType As Boolean
        Public IsSet As Boolean
        Public IsString As Boolean
        Public IsIEnumerable As Boolean
        Public EnumerableSequenceEqual As MethodInfo

        Public Lock As New Object
    End Class

    ''' <summary>
    ''' Keyed by exact property name with the default case-sensitive comparer, so names passed to
    ''' RaiseChanged must match the property's casing to be filtered.
    ''' </summary>
    Private LastPropertyValues As New Dictionary(Of String, LastPropertyValue)

    ''' <summary>
    ''' Names added here always pass FilterNonChanged, and their getters are not read. The set
    ''' compares names case-sensitively.
    ''' </summary>
    Protected Sub RegisterNoFilter(ByVal ParamArray PropertyNames As String())
        For Each PropertyName In PropertyNames
            Me.NoFilterProperties.Add(PropertyName)
        Next
    End Sub
    Private NoFilterProperties As New HashSet(Of String)

    Public ReadOnly Property NoFilterReferenceTypes As Boolean
    Public Shared Property NoFilterDefault As Boolean = False
    ''' <summary>
    ''' Copied from the shared default when the instance is created; later changes to
    ''' NoFilterDefault do not affect existing instances.
    ''' </summary>
    Public Property NoFilter As Boolean = Me.NoFilterDefault

    ''' <summary>
    ''' Overridable identifier; the base returns Nothing.
    ''' </summary>
    Public Overridable ReadOnly Property Key As String
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region " Generic Properties "
    ''' <summary>
    ''' Subclass-only public instance properties found in the constructor; used when RaiseChanged or
    ''' RegisterWatchType receives no names.
    ''' </summary>
    Private AllProperties As PropertyInfo()
#End Region

#Region " Latency "
    ''' <summary>
    ''' Returns a snapshot array of the shared statistics, taken under the same lock that writers
    ''' use, and reports through the ByRef parameter how many milliseconds have passed since the
    ''' statistics stopwatch started.
    ''' </summary>
    Public Shared Function GetRaiseDelays(ByRef TimeSinceStartMS As Long) As IEnumerable(Of KeyValuePair(Of String, RaiseDelayStatistics))
        SyncLock BaseDataInfo.RaiseDelayLock
            TimeSinceStartMS = BaseDataInfo.RaiseDelayStart.ElapsedMilliseconds
            Return BaseDataInfo.RaiseDelayStatisticsByKey.ToArray
        End SyncLock
    End Function
#End Region

#Region " IDisposable "
    ''' <summary>
    ''' To detect redundant dispose calls
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Dispose method.
    ''' </summary>
    ''' <param name="disposing">Invoked in the expected .Net way.</param>
    ''' <remarks>
    ''' Should cleanup local resources, including calling other IDisposable's Dispose() methods.
    ''' Setting large data objects to nothing may be appropriate, but is unnecessary. Object
    ''' references are managed by the garbage collector.
    ''' </remarks>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The flag is read and written with Volatile, so timer ticks and RaiseChanged on other
        ' threads see disposal promptly, and a second Dispose call returns at once.
        If Volatile.Read(Me.disposedValue) Then Exit Sub
        Volatile.Write(Me.disposedValue, True)

        If disposing Then
            ' Timers are disposed first so no new periodic ticks start while the rest is torn
            ' down.
            SyncLock Me.PeriodicRegistrationsLock
                For Each Timer In Me.PeriodicRegistrations
                    Timer.Dispose()
                Next

                Me.PeriodicRegistrations.Clear()
            End SyncLock

            ' Clearing the store reference makes any store message delivered after this point exit
            ' at its Store Is Nothing check.
            Me.StoreValue = Nothing

            Me.AllProperties = Nothing

            Me.WatchTypes.Clear()
            Me.LastPropertyValues.Clear()

            ' Removes this exact weak reference from the registry under its lock instead of
            ' waiting for the pruning pass in the constructor.
            If Not Me.InstanceReference Is Nothing Then
                SyncLock BaseDataInfo.InstancesLock
                    BaseDataInfo.Instances.Remove(Me.InstanceReference)
                    Me.InstanceReference = Nothing
                End SyncLock
            End If

            ' Detaches this instance from every provider it subscribed to, so providers no longer
            ' reference it through the handler.
            SyncLock Me.ValueProvidersLock
                For Each ValueProvider In Me.ValueProviders.Keys
                    RemoveHandler ValueProvider.ValueChanged, AddressOf Me.ValueProvider_ValueChanged
                Next

                Me.ValueProvidersByProperty.Clear()
                Me.ValueProviders.Clear()
            End SyncLock

            SyncLock Me.HistoryLock
                If Me.HistoryValue Is Nothing Then Exit Sub

                Me.HistoryValue.Clear()
            End SyncLock
        End If

        'Unmanaged resources are released here.
    End Sub

    ''' <summary>
    ''' Public IDisposable entry point; it runs the managed cleanup path by passing True.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub
#End Region

End Class
End Namespace
