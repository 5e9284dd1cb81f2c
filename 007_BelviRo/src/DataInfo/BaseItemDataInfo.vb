' Exposes the first stored object of type T as Item, read fresh from the store on every access,
' together with IsEmpty and IsNotEmpty, which are registered for change notification under those
' property names. Subclasses can register child types. IsFiltered then returns True for an object
' of such a type, or of a type derived from one, unless walking up the store's parent links from
' it reaches the same instance that Item currently returns.
Imports System.Diagnostics.CodeAnalysis
Imports BelviRo.OmniStore

Namespace DataInfo
Public Class BaseItemDataInfo(Of T As {Class, IStorable})
    Inherits BaseDataInfo

    Private ChildWatchTypes As New HashSet(Of Type)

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

    Public Overridable ReadOnly Property Item As T
        Get
            ' Nothing is cached: IsEmpty, IsNotEmpty and each recursion step of IsChild query the
            ' store again.
            Return Store.GetFirstObject(Of T)(False)
        End Get
    End Property

    Public Sub New(ByVal TheStore As Store)
        MyBase.New(TheStore)
        RegisterWatchType(Of T)("Item", "IsEmpty", "IsNotEmpty")
    End Sub

    Protected Sub RegisterChildWatchType(Of WatchT As {Class, IStorable})(ByVal ParamArray PropertyNames() As String)
        Dim ItemType = GetType(WatchT)
        If Not ChildWatchTypes.Contains(ItemType) Then
            ChildWatchTypes.Add(ItemType)
        End If
        'This child types needs to be watched just like any other type! (was being watched by the above line)
        RegisterWatchType(Of WatchT)(PropertyNames)
    End Sub

    ''' <summary>
    ''' Walks up the parent chain recursively. It returns False at an object outside the store or at
    ''' the root, and it matches Item by reference, not by Equals.
    ''' </summary>
    Private Function IsChild(ByVal TheItem As IStorable) As Boolean
        If Not Store.IsInStore(TheItem) Then
            Return False
        End If
        Dim ItemParent = Store.GetParent(TheItem)
        If ItemParent Is Nothing Then
            Return False
        End If
        If ItemParent Is Item Then
            Return True
        End If
        Return IsChild(ItemParent)
    End Function

    Protected Overrides Function IsFiltered(ByVal TheItem As IStorable) As Boolean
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
