Imports System.IO
Imports BelviRo.OmniStore
Imports BelviRo.OmniStore.NodeStores

Public Class StoreTests

    <Fact>
    Public Sub AddQueryParentChildRemove()
        Dim S = Store.Create(True, False)
        Dim F As New Folder("a"), N1 As New Note("one"), N2 As New Note("two")
        S.Add(F)
        ' N1 goes under F and N2 stays at the top level.
        S.Add(N1, F)
        S.Add(N2)
        ' Passing True counts nested notes too (both notes), while False counts only the top-level
        ' N2.
        Assert.Equal(2, S.GetObjects(Of Note)(True).Count)
        Assert.Single(S.GetObjects(Of Note)(False))
        Assert.Same(N1, S.GetFirstObject(Of Note)(F))
        Assert.Same(F, S.GetParent(N1))
        Assert.Same(N1, S.GetObjectById(S.GetObjectId(N1)))
        ' Removing F also takes its child N1 out of the store, while N2 stays.
        Assert.True(S.Remove(F))
        Assert.False(S.IsInStore(N1))
        Assert.True(S.IsInStore(N2))
        ' Adding to the store while enumerating Types does not throw, and the Tag type then
        ' appears in Types.
        For Each T In S.Types
            S.Add(New Tag(T.Name))
        Next
        Assert.Contains(GetType(Tag), S.Types)
    End Sub

    <Fact>
    Public Sub LinkAndRefusedExchangeKeepTheIndexesRight()
        Dim S = Store.Create(True, False)
        Dim A As New Folder("a"), B As New Folder("b"), Child As New Note("c")
        S.AddPersistent(A)
        S.AddPersistent(B)
        ' Child names a parent key that no item has, until Link puts it under A; after that, no
        ' item is seeking a parent.
        S.AddPersistent(Child, "Folder:missing")
        S.Link(A, Child)
        Assert.Empty(S.GetSeekingPersistentParent())
        Assert.Same(A, S.GetParent(Child))
        ' The replacement's key, Folder:c, differs from A's Folder:a, and with True the key
        ' Folder:b already belongs to B; both exchanges are refused and A stays.
        Assert.Throws(Of InvalidOperationException)(Sub() S.Exchange(A, New Folder("c")))
        Assert.Throws(Of InvalidOperationException)(Sub() S.Exchange(A, New Folder("b"), True))
        Assert.True(S.IsInStore(A))
        Assert.Equal({"a", "b"}, S.GetObjects(Of Folder)().Select(Function(F) F.Name).OrderBy(Function(x) x))
    End Sub

    <Fact>
    Public Sub PersistentItemsComeBackInANewStore()
        Dim Dir = Directory.CreateTempSubdirectory("belviro")
        Try
            ' Saves run in the background, so the test waits for two node files, one per item,
            ' before opening a second store on the same folder.
            Dim S1 = Store.Create(True, False, New JsonNodeStore(Dir))
            Dim F As New Folder("docs")
            S1.AddPersistent(F)
            S1.AddPersistent(New Note("kept"), F)
            Assert.True(Wait.Until(Function() Dir.GetFiles.Length = 2))

            Dim S2 = Store.Create(True, False, New JsonNodeStore(Dir))
            ' S2 reads the folder back and restores the parent link, so the note is found under
            ' the loaded folder.
            Dim F2 = S2.GetSingleObject(Of Folder)()
            Assert.Equal("docs", F2.Name)
            Assert.Equal("kept", S2.GetSingleObject(Of Note)(F2).Text)
            Assert.True(S2.GetPersistencyInfo(F2).IsPersistent)
        Finally
            Dir.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub RemovedPersistentItemStaysRemovedAfterARestart()
        Dim Dir = Directory.CreateTempSubdirectory("belviro")
        Try
            Dim S1 = Store.Create(True, False, New JsonNodeStore(Dir))
            Dim Gone As New Note("gone")
            S1.AddPersistent(Gone)
            S1.Remove(Gone)
            ' The save pool runs in order: once this save is written, the delete before it ran.
            Dim Last As New Note("last")
            S1.AddPersistent(Last)
            ' File names carry the item's id in upper case, which the wait below matches.
            Dim LastId = S1.GetObjectId(Last).ToString.ToUpperInvariant
            Assert.True(Wait.Until(Function() Dir.GetFiles.Any(Function(F) F.Name.Contains(LastId))))
            ' A short margin after the file appears, before a second store reads the folder.
            Thread.Sleep(100)
            Dim S2 = Store.Create(True, False, New JsonNodeStore(Dir))
            ' Only "last" comes back, because the removed note left no file behind.
            Assert.Equal({"last"}, S2.GetObjects(Of Note)().Select(Function(N) N.Text))
        Finally
            Dir.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub StrayFileInTheNodeFolderIsReportedAndTheStoreStarts()
        Dim Dir = Directory.CreateTempSubdirectory("belviro")
        Try
            File.WriteAllText(Path.Combine(Dir.FullName, "readme.txt"), "not a node")
            Dim Failed As Exception = Nothing
            ' Load failures arrive as a message; the listener keeps only the failure that names
            ' readme.txt.
            Dim L = Store.Message_LoadPersistentItemFailed.CreateListener(Sub(e) If e.LoadError.Message.Contains("readme.txt") Then Failed = e.LoadError)
            Dim S = Store.Create(True, False, New JsonNodeStore(Dir))
            ' The store still starts and holds no notes; the failure message can arrive later, so
            ' it is waited for.
            Assert.Empty(S.GetObjects(Of Note)())
            Assert.True(Wait.Until(Function() Failed IsNot Nothing))
            GC.KeepAlive(L)
        Finally
            Dir.Delete(True)
        End Try
    End Sub

    <Fact>
    Public Sub ChangeMessagesReachListenersOfThatStoreOnly()
        Dim S = Store.Create(True, False), Other = Store.Create(True, False)
        Dim Got As New Concurrent.ConcurrentQueue(Of String)
        ' These listeners are bound to S, so the add in Other produces no message for them.
        Dim L1 = Store.Message_ItemAdded.CreateListener(S, Sub(e) Got.Enqueue("added"))
        Dim L2 = Store.Message_ItemChanged.CreateListener(S, Sub(e) Got.Enqueue("changed"))
        Dim L3 = Store.Message_ItemRemoved.CreateListener(S, Sub(e) Got.Enqueue("removed"))
        Other.Add(New Note("elsewhere"))
        Dim N As New Note("n")
        S.Add(N)
        N.RaiseChanged()
        S.Remove(N)
        ' Waits for three messages, then pauses briefly so that any extra message would also show
        ' up in the comparison.
        Assert.True(Wait.Until(Function() Got.Count >= 3))
        Thread.Sleep(100)
        ' Messages go out on the store's event threads, so their order is not fixed.
        Assert.Equal({"added", "changed", "removed"}, Got.OrderBy(Function(x) x))
        GC.KeepAlive(L1) : GC.KeepAlive(L2) : GC.KeepAlive(L3)
    End Sub

    <Fact>
    Public Sub LockContextChangeIdGoesWithTheEventsMadeInIt()
        Dim S = Store.Create(True, False)
        Dim Id = Guid.NewGuid
        Dim Got As New Concurrent.ConcurrentDictionary(Of String, Guid?)
        ' Records each added note's ChangeId under its text.
        Dim L = Store.Message_ItemAdded.CreateListener(S, Sub(e) Got(DirectCast(e.Item, Note).Text) = e.ChangeId)
        ' Adds made inside UsingLockContext(Id) carry Id, while the add after the context carries
        ' no ChangeId.
        Using S.UsingLockContext(Id)
            S.Add(New Note("inside"))
        End Using
        S.Add(New Note("after"))
        Using S.UsingLockContext(Id)
            ' A nested context without an id, opened and closed inside the outer one, leaves Id in
            ' force for the "nested" add.
            S.UsingLockContext().Dispose()
            S.Add(New Note("nested"))
        End Using
        Assert.True(Wait.Until(Function() Got.Count = 3))
        Assert.Equal(Id, Got("inside"))
        Assert.Null(Got("after"))
        Assert.Equal(Id, Got("nested"))
        GC.KeepAlive(L)
    End Sub

    <Fact>
    Public Sub ChangesOfOneItemWaitingToBeSentMerge()
        Dim S = Store.Create(True, False)
        Dim N As New Note("n"), Last As Note = Nothing, Count = 0
        S.Add(N)
        Dim L = Store.Message_ItemChanged.CreateListener(S, Sub(e)
                                                                Last = e.NewItem
                                                                Interlocked.Increment(Count)
                                                            End Sub)
        Dim X As New Note("x")
        ' Inside one lock context, the change to N and its exchange for X are both pending for the
        ' same item; they go out as a single change message whose NewItem is X.
        Using S.UsingLockContext()
            N.RaiseChanged()
            S.Exchange(N, X)
        End Using
        Assert.True(Wait.Until(Function() Count > 0))
        ' The pause gives a second message time to show up; the count must stay at 1.
        Thread.Sleep(100)
        Assert.Equal(1, Count)
        Assert.Same(X, Last)
        Assert.Same(X, S.GetSingleObject(Of Note))
        GC.KeepAlive(L)
    End Sub

    <Fact>
    Public Sub LockContextKeepsOtherThreadsOut()
        Dim S = Store.Create(True, False)
        Dim Added As Task
        Using S.UsingLockContext()
            Assert.True(S.IsInLock())
            ' While this thread holds the lock, an Add from another thread blocks; after 100 ms it
            ' has not finished and the store holds no notes.
            Added = Task.Run(Sub() S.Add(New Note("late")))
            Thread.Sleep(100)
            Assert.False(Added.IsCompleted)
            Assert.Empty(S.GetObjects(Of Note)())
        End Using
        ' Leaving the context releases the lock, so the blocked Add completes.
        Assert.True(Added.Wait(5000))
        Assert.False(S.IsInLock())
        Using S.UsingLockContext()
            Dim Ex As Exception = Nothing
            ' On another thread, a 10 ms lock wait against the lock held here ends in
            ' TimeoutException, which Record.Exception captures for the assert on this thread.
            Dim Late As New Thread(Sub() Ex = Record.Exception(Sub() S.UsingLockContext(LockTimeout:=TimeSpan.FromMilliseconds(10)).Dispose()))
            Late.Start()
            Late.Join()
            Assert.IsType(Of TimeoutException)(Ex)
        End Using
    End Sub

    <Fact>
    Public Sub ReadOnlyReplicaFollowsChanges()
        Dim Source = Store.Create(True, True), Replica = Store.Create(False, False)
        Dim P As New Folder("p")
        Source.Add(P)
        Source.Add(New Note("a"), P)
        ' GetChanges(0) returns every change from the start, and its LastVersion is where the next
        ' request begins.
        Dim Changes = Source.GetChanges(0)
        Replica.ApplyChanges(Changes)
        Dim P2 = Replica.GetSingleObject(Of Folder)()
        Assert.Equal("a", Replica.GetSingleObject(Of Note)(P2).Text)
        ' The source store refuses to apply changes.
        Assert.Throws(Of InvalidOperationException)(Sub() Source.ApplyChanges(Changes))
        Source.Remove(P)
        ' Only the changes after LastVersion are fetched, and removing P takes its note out of the
        ' replica as well.
        Replica.ApplyChanges(Source.GetChanges(Changes.LastVersion))
        Assert.Empty(Replica.GetObjects(Of Note)(True))
    End Sub

    <Fact>
    Public Sub ReplicaFollowsChangesAfterAVersionReset()
        Dim Source = Store.Create(True, True), Replica = Store.Create(False, False)
        Dim P As New Folder("p"), A As New Note("a"), B As New Note("b")
        Source.Add(P)
        Dim First = Source.GetChanges(0)
        Source.Add(A, P)
        Source.Add(B, P)
        Dim Second = Source.GetChanges(First.LastVersion)
        Replica.ApplyChanges(First)
        Replica.ApplyChanges(Second)
        ' The replica applies the reset, and later changes are requested from Reset.LastVersion.
        Dim Reset = Source.VersionReset(Second.LastVersion)
        Replica.ApplyChanges(Reset)
        A.Text = "a2"
        A.RaiseChanged()
        Source.Remove(B)
        ' ForceWait, as the store's notification threads may hold the lock just now.
        Dim Third = Source.GetChanges(Reset.LastVersion, True)
        Replica.ApplyChanges(Third)
        ' The replica then holds only A with its new text, since B was removed.
        Assert.Equal({"a2"}, Replica.GetObjects(Of Note)(True).Select(Function(N) N.Text))
        ' Nothing is left to send after Third.
        Assert.Empty(Source.GetChanges(Third.LastVersion, True).Changes)
    End Sub

    <Fact>
    Public Sub EqualItemsKeepTheirOwnNodesInReplicasAndSnapshots()
        Dim Source = Store.Create(True, True), Replica = Store.Create(False, False)
        Source.Add(New Tag("same"))
        ' The orphan names a parent key that does not exist and is copied like any other item.
        Source.AddPersistent(New Tag("orphan"), "Folder:missing")
        Replica.ApplyChanges(Source.GetChanges(0))
        Assert.True(Source.TestIsEquivalent(Replica))
        ' A second Tag equal to the first is kept as a separate item, so the store holds three
        ' Tags.
        Source.Add(New Tag("same"))
        Dim Changes = Source.GetChanges(0)
        Dim Raised = 0
        AddHandler Replica.ItemChanged_Synchronous, Sub(sender, e) Interlocked.Increment(Raised)
        Changes.TrackingReset = True
        ' With TrackingReset set, applying the same full change set twice still leaves three Tags,
        ' with no duplicates.
        Replica.ApplyChanges(Changes)
        Replica.ApplyChanges(Changes)
        Assert.Equal(3, Replica.GetObjects(Of Tag)().Count)
        Replica.GetObjects(Of Tag)().First.RaiseChanged()
        ' Raising Changed on one replica Tag fires ItemChanged_Synchronous once, although another
        ' Tag is equal to it.
        Assert.Equal(1, Raised)
        ' The snapshot holds all three Tags and keeps the orphan waiting for its missing parent
        ' key.
        Dim Copy = Source.AsSnapshot
        Assert.Equal(3, Copy.GetObjects(Of Tag)().Count)
        Assert.Equal("Folder:missing", Copy.GetSeekingPersistentParent().Single.Key)
    End Sub

    <Fact>
    Public Sub JsonNodeStoreReadsLegacyNamesAndDropsDamagedFiles()
        Dim Dir = Directory.CreateTempSubdirectory("belviro")
        Try
            Dim S1 = Store.Create(True, False, New JsonNodeStore(Dir))
            Dim Gone As New Note("gone")
            S1.AddPersistent(New Note("kept"))
            S1.AddPersistent(Gone)
            Assert.True(Wait.Until(Function() Dir.GetFiles.Length = 2))
            S1.Remove(Gone)
            Assert.True(Wait.Until(Function() Dir.GetFiles.Length = 1))
            Dim Kept = Dir.GetFiles.Single
            ' The third underscore-separated part of the file name is the id followed by .json.
            Dim Id = Kept.Name.Split("_"c)(2).Replace(".json", "")
            ' Renames the file to the shorter Id_Note.json form, which the new store must still
            ' read.
            Kept.MoveTo(Path.Combine(Dir.FullName, $"{Id}_Note.json"))
            ' The content "{" cannot be parsed as JSON.
            File.WriteAllText(Path.Combine(Dir.FullName, "damaged.json"), "{")
            ' Reads as a node entry with neither node nor item; it is reported and skipped.
            File.WriteAllText(Path.Combine(Dir.FullName, $"{Guid.NewGuid}_Note.json"), "{}")
            ' DeleteAndIgnore deletes the damaged files and goes on loading, so "kept" still loads
            ' and damaged.json is gone.
            Dim S2 = Store.Create(True, False, New JsonNodeStore(Dir, JsonNodeStore.DamagedNodesOnLoadBehavior.DeleteAndIgnore))
            Assert.Equal("kept", S2.GetSingleObject(Of Note)().Text)
            Assert.False(File.Exists(Path.Combine(Dir.FullName, "damaged.json")))
        Finally
            Dir.Delete(True)
        End Try
    End Sub

End Class
