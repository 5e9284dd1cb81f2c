Imports BelviRo.OmniStore
Imports BelviRo.OmniStore.Accessors
Imports BelviRo.OmniStore.Accessors.Tree

''' <summary>
''' Each test builds its own store with Store.Create(True, False). Changed counters use Interlocked
''' and are checked through Wait.Until, so the tests still pass when Changed is raised later or on
''' another thread.
''' </summary>
Public Class AccessorTests

    ''' <summary>
    ''' This subclass only exists so the test can construct the tree node. It forwards the store,
    ''' the False flag and the parent unchanged to the base.
    ''' </summary>
    Private Class NotesNode
        Inherits ItemsTreeNodeSimple(Of Note)
        Public Sub New(S As Store, Parent As IStorable)
            MyBase.New(S, False, Parent)
        End Sub
    End Class

    Private Class NoteNode
        Inherits ItemTreeNodeSimple(Of Note)
        Public Sub New(S As Store)
            MyBase.New(S, False)
        End Sub
    End Class

    <Fact>
    Public Sub SingleItemSetsOneItemAndRaisesChanged()
        Dim S = Store.Create(True, False)
        Dim A As New SingleItem(Of Note)(S)
        Dim Raised = 0
        AddHandler A.Changed, Sub(x, e) Interlocked.Increment(Raised)
        ' Setting Item a second time replaces the first note rather than adding to it, so the
        ' store ends up holding one note.
        A.Item = New Note("first")
        A.Item = New Note("second")
        Assert.Equal("second", A.Item.Text)
        Assert.Single(S.GetObjects(Of Note)())
        ' At least two Changed events are expected, one per assignment; the test allows extra
        ' events.
        Assert.True(Wait.Until(Function() Raised >= 2))
        ' Assigning Nothing takes the accessor's item out of the store, leaving no notes.
        A.Item = Nothing
        Assert.Empty(S.GetObjects(Of Note)())
    End Sub

    <Fact>
    Public Sub SingleChildItemFollowsItsParentOnly()
        Dim S = Store.Create(True, False)
        Dim P1 As New Folder("p1"), P2 As New Folder("p2")
        S.Add(P1) : S.Add(P2)
        Dim A As New SingleChildItem(Of Note, Folder)(S, P1)
        Dim Raised = 0
        AddHandler A.Changed, Sub(x, e) Interlocked.Increment(Raised)
        ' This note sits under P2, which the accessor does not follow, so it must not count toward
        ' Raised.
        S.Add(New Note("other"), P2)
        A.Item = New Note("mine")
        Assert.Equal("mine", A.Item.Text)
        ' After the expected single event arrives, the 100 ms pause gives a stray event from the
        ' P2 note time to show up before the count is checked again.
        Assert.True(Wait.Until(Function() Raised = 1))
        Thread.Sleep(100)
        Assert.Equal(1, Raised)
    End Sub

    <Fact>
    Public Sub MultipleItemsRaisesChangedWhenItsItemsAreSet()
        Dim S = Store.Create(True, False)
        Dim A As New MultipleItems(Of Note)(S)
        Dim Raised = 0
        AddHandler A.Changed, Sub(x, e) Interlocked.Increment(Raised)
        A.Items = {New Note("a"), New Note("b")}
        ' Items comes back in the order of the assigned array.
        Assert.Equal({"a", "b"}, A.Items.Select(Function(N) N.Text))
        Assert.True(Wait.Until(Function() Raised > 0))
    End Sub

    <Fact>
    Public Sub MultipleItemsEachExchangesByKeyAndRaisesChanged()
        Dim S = Store.Create(True, False)
        Dim A As New MultipleItemsEach(Of Folder)(S)
        Dim Raised = 0
        AddHandler A.Changed, Sub(x, e) Interlocked.Increment(Raised)
        Dim KeptA As New Folder("a")
        ' The second assignment shares the key "a" with KeptA, drops "b" and brings in "c". The
        ' store is expected to hold NewA in place of KeptA.
        A.Items = {KeptA, New Folder("b")}
        Dim NewA As New Folder("a")
        A.Items = {NewA, New Folder("c")}
        ' The names are sorted before comparing, so the test does not depend on the order of
        ' Items.
        Assert.Equal({"a", "c"}, A.Items.Select(Function(F) F.Name).OrderBy(Function(N) N))
        Assert.True(S.IsInStore(NewA))
        Assert.False(S.IsInStore(KeptA))
        Assert.True(Wait.Until(Function() Raised > 0))
        ' Assigning Nothing leaves Items empty rather than Nothing.
        A.Items = Nothing
        Assert.Empty(A.Items)
    End Sub

    <Fact>
    Public Sub MultipleItemsEachUnderAParentRaisesChanged()
        Dim S = Store.Create(True, False)
        Dim P As New Folder("p")
        S.Add(P)
        Dim A As New MultipleItemsEach(Of Note)(S, False, P)
        Dim Raised = 0
        AddHandler A.Changed, Sub(x, e) Interlocked.Increment(Raised)
        A.Items = {New Note("x"), New Note("y")}
        ' Both notes are stored as children of P, which GetObjects with P as the parent counts.
        Assert.Equal(2, S.GetObjects(Of Note)(P).Count)
        Assert.True(Wait.Until(Function() Raised > 0))
    End Sub

    <Fact>
    Public Sub ChangeTrackerCountsChangesOfItsTypeOnly()
        Dim S = Store.Create(True, False)
        ' The flags combined with Or make the tracker report only additions and removals.
        Dim T As New ChangeTracker(Of Note)(S, ChangeTracker(Of Note).ChangeTypes.ItemAdded Or ChangeTracker(Of Note).ChangeTypes.ItemRemoved)
        Dim Kinds As New Concurrent.ConcurrentQueue(Of ChangeTracker(Of Note).ChangeTypes)
        AddHandler T.Changed, Sub(x, e) Kinds.Enqueue(e.ChangeType)
        Dim N As New Note("n")
        ' Only the add and the remove of N match both the type and the flags. The folder is
        ' another type and RaiseChanged is another kind of change, so Version stops at 2UL.
        S.Add(New Folder("f"))
        S.Add(N)
        N.RaiseChanged()
        S.Remove(N)
        Assert.True(Wait.Until(Function() T.Version = 2UL))
        Thread.Sleep(100)
        ' Kinds is sorted because the two events may arrive in either order.
        Assert.Equal({ChangeTracker(Of Note).ChangeTypes.ItemAdded, ChangeTracker(Of Note).ChangeTypes.ItemRemoved}, Kinds.OrderBy(Function(K) K))
    End Sub

    <Fact>
    Public Sub TreeNodesReadThroughToTheStore()
        Dim S = Store.Create(True, False)
        Dim P As New Folder("p")
        S.Add(P)
        Dim Notes As New NotesNode(S, P)
        Notes.Add(New Note("one"))
        Notes.Add(New Note("two"))
        S.Add(New Note("elsewhere"))
        ' The "elsewhere" note has no parent, so the node under P counts only "one" and "two".
        Assert.Equal(2, Notes.Items.Count)
        Assert.Same(P, Notes.Find(Function(N) N.Text = "two").ParentItem)
        Dim SingleNote As New NoteNode(S)
        ' A single-item node built without a parent is expected to read the top-level note, not
        ' either of the notes under P.
        Assert.Equal("elsewhere", SingleNote.Item.Value.Text)
        SingleNote.SetItem(New Note("replaced"))
        Assert.Equal("replaced", SingleNote.Item.Value.Text)
        ' Clear removes the node's notes, while the parent folder stays in the store.
        Notes.Clear()
        Assert.Empty(Notes.Items)
        Assert.True(S.IsInStore(P))
    End Sub

End Class
