' Exposes all stored objects of type T as Items, re-queried from the store on each access, with
' IsEmpty and IsNotEmpty derived from it and registered under those names for the chosen change
' types. The include-with-parents flag is fixed at construction and forwarded to every GetObjects
' call. Subclasses register child types. IsFiltered returns True for an object of such a type, or
' of a subtype, unless some ancestor in the store is an instance of T.
Imports System.Diagnostics.CodeAnalysis
Imports BelviRo.OmniStore

Namespace DataInfo
Public Class BaseItemsDataInfo(Of T As {Class, IStorable})
    Inherits BaseDataInfo

    Private ChildWatchTypes As New HashSet(Of Type)

    Private IncludeWithParentsValue As Boolean
    ''' <summary>
    ''' True when Items is Nothing or contains no objects.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            Dim TheItems = Items
            ' Any() stops after the first element, but it still runs a fresh store query through
            ' Items.
            Return TheItems Is Nothing OrElse Not TheItems.Any()
        End Get
    End Property

    Public ReadOnly Property IsNotEmpty As Boolean
        Get
            Return Not IsEmpty
        End Get
    End Property

    Public ReadOnly Property Items As IEnumerable(Of T)
        Get
            Return Store.GetObjects(Of T)(IncludeWithParentsValue)
        End Get
    End Property

    Public Sub New(ByVal TheStore As Store, Optional ShouldIncludeWithParents As Boolean = False, Optional ThePropertyChangeTypes As PropertyChangeTypes = PropertyChangeTypes.All)
        MyBase.New(TheStore)
        IncludeWithParentsValue = ShouldIncludeWithParents
        RegisterWatchType(Of T)(ThePropertyChangeTypes, "Items", "IsEmpty", "IsNotEmpty")
    End Sub

    Public ReadOnly Property IncludeWithParents As Boolean
        Get
            Return IncludeWithParentsValue
        End Get
    End Property

    Protected Sub RegisterChildWatchType(Of WatchT As {Class, IStorable})(ByVal ParamArray PropertyNames() As String)
        Dim ItemType = GetType(WatchT)
        If Not ChildWatchTypes.Contains(ItemType) Then
            ChildWatchTypes.Add(ItemType)
        End If
        RegisterWatchType(Of WatchT)(PropertyNames)
    End Sub

    ''' <summary>
    ''' Same as the overload above, but it forwards the change types, so child registrations can be
    ''' limited like the one for T in the constructor.
    ''' </summary>
    Protected Sub RegisterChildWatchType(Of WatchT As {Class, IStorable})(ByVal ThePropertyChangeTypes As PropertyChangeTypes, ByVal ParamArray PropertyNames() As String)
        Dim ItemType = GetType(WatchT)
        If Not ChildWatchTypes.Contains(ItemType) Then
            ChildWatchTypes.Add(ItemType)
        End If
        RegisterWatchType(Of WatchT)(ThePropertyChangeTypes, PropertyNames)
    End Sub

    Private Function IsChild(ByVal TheItem As IStorable) As Boolean
        If Not Store.IsInStore(TheItem) Then
            Return False
        End If
        Dim ItemParent = Store.GetParent(TheItem)
        If ItemParent Is Nothing Then
            Return False
        End If
        ' Unlike the single-item version, an ancestor of type T or a subtype counts, so a child
        ' below any listed item passes.
        If TypeOf ItemParent Is T Then
            Return True
        End If
        Return IsChild(ItemParent)
    End Function

    Protected Overrides Function IsFiltered(ByVal TheItem As IStorable) As Boolean
        ' Checks the runtime type and then each base type, so registering a base class also covers
        ' objects of its subclasses.
        Dim CurrentType As Type = TheItem.GetType()
        While CurrentType IsNot Nothing
            If ChildWatchTypes.Contains(CurrentType) AndAlso Not IsChild(TheItem) Then
                Return True
            End If
            CurrentType = CurrentType.BaseType
        End While
        Return False
    End Function

End Class

End Namespace
