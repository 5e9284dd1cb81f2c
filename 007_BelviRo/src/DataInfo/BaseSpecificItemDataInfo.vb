' Tracks one particular stored object, identified by the object id captured at construction, and
' also snapshots the ids of all its ancestors at that moment. Item looks the object up by id on
' each read, or returns the copy taken by Freeze until Thaw. IsFiltered decides which objects
' concern this instance: objects outside the store are always filtered, and objects in T's type
' hierarchy pass only when they are the tracked object, unless a related type was registered for
' watching. Registered child or parent types pass only when they sit below the tracked object or
' among its snapshot ancestors.
Imports System.Diagnostics.CodeAnalysis
Imports BelviRo.OmniStore

Namespace DataInfo

Public Class BaseSpecificItemDataInfo(Of T As {Class, IStorable}) 'lot of special rules here...
    Inherits BaseDataInfo

    Private ChildWatchTypes As New HashSet(Of Type)
    Private ParentWatchTypes As New HashSet(Of Type)
    Private FrozenItem As T
    ''' <summary>
    ''' Guid.Empty when no item was given, when the item was not in the store, or after a store
    ''' reset.
    ''' </summary>
    Private ItemObjectIdValue As Guid
    ''' <summary>
    ''' Filled once in the constructor, so later moves in the store do not update it.
    ''' </summary>
    Private ItemParentsObjectIdsValue As New HashSet(Of Guid)
    ''' <summary>
    ''' Set by the RegisterWatchType override when a type related to T by inheritance is watched. It
    ''' makes IsFiltered pass every instance in T's hierarchy, not just the tracked one.
    ''' </summary>
    Private _IncludeOtherInstancesOfSelf As Boolean = False

    Public ReadOnly Property IsEmpty As Boolean
        Get
            Return Item Is Nothing
        End Get
    End Property

    Public ReadOnly Property IsNotEmpty As Boolean
        Get
            Return Item IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property Item As T
        Get
            If IsFrozen Then
                Return FrozenItem
            Else
                Return Store.GetObjectById(ItemObjectIdValue)
            End If
        End Get
    End Property

    Public ReadOnly Property ItemObjectId As Guid
        Get
            Return ItemObjectIdValue
        End Get
    End Property

    Public ReadOnly Property ItemParentsObjectIds As IReadOnlySet(Of Guid)
        Get
            Return ItemParentsObjectIdsValue.ToHashSet()
        End Get
    End Property

    Public Sub New(ByVal TheStore As Store, ByVal TheSpecificItem As T)
        MyBase.New(TheStore)
        If TheSpecificItem Is Nothing Then
            ItemObjectIdValue = Guid.Empty
            Return
        End If
        Try
            ItemObjectIdValue = Store.GetObjectId(TheSpecificItem)
            ItemParentsObjectIdsValue = New HashSet(Of Guid)
            Dim CurrentPotentialParent = Store.GetParent(TheSpecificItem)
            While CurrentPotentialParent IsNot Nothing
                Dim TheObjectId = Store.GetObjectId(CurrentPotentialParent)
                ItemParentsObjectIdsValue.Add(TheObjectId)
                CurrentPotentialParent = Store.GetParent(CurrentPotentialParent)
            End While
        Catch ex As InvalidOperationException
            'This happens if the passed in item is not in the store.  In this case, just set the object id to empty...
            ItemObjectIdValue = Guid.Empty
        End Try
    End Sub

    Protected Sub RegisterWatchSelf(ParamArray PropertyNames() As String)
        RegisterWatchType(Of T)(PropertyNames)
    End Sub

    Protected Overrides Sub RegisterWatchType(Of WatchT As {Class, IStorable})(ThePropertyChangeTypes As PropertyChangeTypes, ParamArray PropertyNames() As String)
        MyBase.RegisterWatchType(Of WatchT)(ThePropertyChangeTypes, PropertyNames)
        ' Related means the same type, a base of T or a type derived from T. For example, with T a
        ' derived class, watching its base class also sets the flag.
        If GetType(WatchT) Is GetType(T) OrElse GetType(WatchT).IsAssignableFrom(GetType(T)) OrElse GetType(T).IsAssignableFrom(GetType(WatchT)) Then
            _IncludeOtherInstancesOfSelf = True
        End If
    End Sub

    Protected Sub RegisterChildWatchType(Of WatchT As {Class, IStorable})(ByVal ParamArray PropertyNames() As String)
        RegisterChildWatchType(Of WatchT)(PropertyChangeTypes.All, PropertyNames)
    End Sub

    ''' <summary>
    ''' Child registrations go through the overridden RegisterWatchType, so a child type related to
    ''' T sets the include-other-instances flag as well.
    ''' </summary>
    Protected Sub RegisterChildWatchType(Of WatchT As {Class, IStorable})(ByVal ThePropertyChangeTypes As PropertyChangeTypes, ByVal ParamArray PropertyNames() As String)
        Dim ItemType = GetType(WatchT)
        If Not ChildWatchTypes.Contains(ItemType) Then
            ChildWatchTypes.Add(ItemType)
        End If
        'This child types needs to be watched just like any other type! (was being watched by the above line)
        RegisterWatchType(Of WatchT)(ThePropertyChangeTypes, PropertyNames)
    End Sub

    Protected Sub RegisterParentWatchType(Of WatchT As {Class, IStorable})(ByVal ParamArray PropertyNames() As String)
        RegisterParentWatchType(Of WatchT)(PropertyChangeTypes.All, PropertyNames)
    End Sub

    Protected Sub RegisterParentWatchType(Of WatchT As {Class, IStorable})(ByVal ThePropertyChangeTypes As PropertyChangeTypes, ByVal ParamArray PropertyNames() As String)
        Dim ItemType = GetType(WatchT)
        If Not ParentWatchTypes.Contains(ItemType) Then
            ParentWatchTypes.Add(ItemType)
        End If
        RegisterWatchType(Of WatchT)(ThePropertyChangeTypes, PropertyNames)
    End Sub

    Private Function IsChild(ByVal TheItem As IStorable) As Boolean
        ' Compares object ids against the tracked id while recursing up the live parent chain.
        ' Reaching the root returns False.
        Dim ItemsParent = Store.GetParent(TheItem)
        If ItemsParent Is Nothing Then
            Return False
        End If
        If Store.GetObjectId(ItemsParent) = ItemObjectIdValue Then
            Return True
        End If
        Return IsChild(ItemsParent)
    End Function

    Private Function IsParent(ByVal TheItemId As Guid) As Boolean
        Return ItemParentsObjectIdsValue.Contains(TheItemId)
    End Function

    Protected Overrides Function IsFiltered(ByVal TheItem As IStorable) As Boolean
        Dim CurrentType As Type = TheItem.GetType()

        ' Objects no longer in the store never pass, whatever their type.
        If Not Store.IsInStore(TheItem) Then
            If FilteredTracing Then
                Trace.TraceInformation($"{ChangeTracingIndex}: {Me.GetType.Name}: [FILTERED] Child not in store {TheItem.GetType.Name}")
                Threading.Interlocked.Increment(ChangeTracingIndex)
            End If
            Return True
        End If

        Dim TheItemId = Store.GetObjectId(TheItem)

        ' Example: T is a derived class and the changed object is another instance of it with a
        ' different id. Without the flag this returns True, so only the tracked object itself gets
        ' through.
        If CurrentType Is GetType(T) OrElse
            CurrentType.IsAssignableFrom(GetType(T)) OrElse
            GetType(T).IsAssignableFrom(CurrentType) Then
            If _IncludeOtherInstancesOfSelf Then
                Return False
            End If
            'some sub class of T -- if this is the "specific item" then it is not filtered else it is...
            Return If(TheItemId = ItemObjectIdValue, False, True) 'doesn't need to *NOT* be the item, the style cop check says that is not what is meant...

        Else
            'otherwise...
            While CurrentType IsNot Nothing
                ' The child and parent checks apply to the runtime type and to each base type in
                ' turn, so a subclass of a registered type is handled like the type itself.
                If ChildWatchTypes.Contains(CurrentType) AndAlso Not IsChild(TheItem) Then
                    'It is a child object we are watching for but not our child -- filter it
                    Return True
                End If
                ' Uses the constructor's ancestor snapshot, not the live parent chain that IsChild
                ' walks.
                If ParentWatchTypes.Contains(CurrentType) AndAlso Not IsParent(TheItemId) Then
                    'It is a parent object we are watching for but not our parent -- filter it
                    Return True
                End If

                CurrentType = CurrentType.BaseType
            End While
            Return False
        End If

    End Function

    Protected Overrides Sub OnStoreReset()
        ItemObjectIdValue = Guid.Empty
    End Sub

    Public Overrides Sub Freeze()
        ' Captured before MyBase.Freeze because, once IsFrozen is True, Item returns FrozenItem
        ' instead of reading the store.
        FrozenItem = Item
        MyBase.Freeze()
    End Sub

    Public Overrides Sub Thaw()
        FrozenItem = Nothing
        MyBase.Thaw()
    End Sub

End Class

End Namespace
