Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports BelviRo.DataInfo
Imports BelviRo.OmniStore

''' <summary>
''' Listen records property names in arrival order in a concurrent queue, because the store-driven
''' notifications are checked with Wait.Until and may come from another thread.
''' </summary>
Public Class DataInfoTests

    Private Class Counter
        Inherits BaseDataInfo
        Public Property Value As Integer
        Public Sub New(S As Store)
            MyBase.New(S)
        End Sub
        Public Sub SetValue(V As Integer)
            Value = V
            ' RaiseChanged names the property that changed. The base class is expected to skip the
            ' notification when the value did not change.
            RaiseChanged(NameOf(Value))
        End Sub
    End Class

    Private Class NoteInfo
        Inherits BaseItemDataInfo(Of Note)
        Public ReadOnly Property Text As String
            Get
                Return Item?.Text
            End Get
        End Property
        Public Sub New(S As Store)
            MyBase.New(S)
            ' Registering Note as the watch type makes changes to notes in the store raise
            ' PropertyChanged for Text.
            RegisterWatchType(Of Note)(NameOf(Text))
        End Sub
    End Class

    Private Class NotesInfo
        Inherits BaseItemsDataInfo(Of Note)
        Public Sub New(S As Store)
            MyBase.New(S)
        End Sub
    End Class

    Private Class FolderInfo
        Inherits BaseSpecificItemDataInfo(Of Folder)
        Public ReadOnly Property NoteCount As Integer
            Get
                ' NoteCount counts the notes stored under this folder, and is 0 when there is no
                ' folder.
                Return If(Item Is Nothing, 0, Store.GetObjects(Of Note)(Item).Count)
            End Get
        End Property
        Public Sub New(S As Store, F As Folder)
            MyBase.New(S, F)
            ' A child watch ties notes added under this folder to the NoteCount property.
            RegisterChildWatchType(Of Note)(NameOf(NoteCount))
        End Sub
    End Class

    Private Shared Function Listen(Info As INotifyPropertyChanged) As ConcurrentQueue(Of String)
        Dim Names As New ConcurrentQueue(Of String)
        AddHandler Info.PropertyChanged, Sub(s, e) Names.Enqueue(e.PropertyName)
        Return Names
    End Function

    <Fact>
    Public Sub BaseDataInfoRaisesOnlyChangedValues()
        Dim C As New Counter(Store.Create(True, False))
        Dim Names = Listen(C)
        C.SetValue(1)
        ' Setting the same value again raises nothing, so three calls give two notifications.
        C.SetValue(1)
        C.SetValue(2)
        Assert.Equal({"Value", "Value"}, Names)
    End Sub

    <Fact>
    Public Sub BaseDataInfoCoalescesChanges()
        Dim C As New Counter(Store.Create(True, False)) With {.CoalescePropertyChanges = True}
        ' With coalescing on, five quick changes raise nothing at first. They then produce a
        ' single Value notification.
        C.SetCoalescePropertyChangeTiming(100, 500)
        Dim Names = Listen(C)
        For i = 1 To 5
            C.SetValue(i)
        Next
        Assert.Empty(Names)
        Assert.True(Wait.Until(Function() Names.Count > 0))
        Thread.Sleep(300)
        Assert.Equal({"Value"}, Names)
    End Sub

    <Fact>
    Public Sub BaseItemDataInfoFollowsTheStore()
        Dim S = Store.Create(True, False)
        Dim Info As New NoteInfo(S)
        Dim Names = Listen(Info)
        Assert.True(Info.IsEmpty)
        S.Add(New Note("hello"))
        ' Adding the first note is expected to raise both Text and IsNotEmpty.
        Assert.True(Wait.Until(Function() Names.Contains("Text") AndAlso Names.Contains("IsNotEmpty")))
        Assert.Equal("hello", Info.Text)
    End Sub

    <Fact>
    Public Sub BaseItemsDataInfoFollowsTheStore()
        Dim S = Store.Create(True, False)
        Dim Info As New NotesInfo(S)
        Dim Names = Listen(Info)
        Assert.True(Info.IsEmpty)
        Dim N As New Note("a")
        S.Add(N)
        Assert.True(Wait.Until(Function() Names.Contains("Items")))
        Assert.Single(Info.Items)
        Assert.True(Info.IsNotEmpty)
    End Sub

    <Fact>
    Public Sub BaseSpecificItemDataInfoWatchesItsOwnChildrenOnly()
        Dim S = Store.Create(True, False)
        Dim Mine As New Folder("mine"), Other As New Folder("other")
        S.Add(Mine) : S.Add(Other)
        Dim Info As New FolderInfo(S, Mine)
        Dim Names = Listen(Info)
        ' A note under the other folder must raise nothing during the 200 ms pause.
        S.Add(New Note("x"), Other)
        Thread.Sleep(200)
        Assert.Empty(Names)
        S.Add(New Note("y"), Mine)
        Assert.True(Wait.Until(Function() Names.Contains("NoteCount")))
        ' By now the note under Mine has been added, so the count reads 1.
        Assert.Equal(1, Info.NoteCount)
        Assert.Same(Mine, Info.Item)
    End Sub

End Class
