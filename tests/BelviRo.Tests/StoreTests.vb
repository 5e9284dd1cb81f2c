Imports System.IO
Imports BelviRo.OmniStore
Imports BelviRo.OmniStore.NodeStores

Public Class StoreTests

    <Fact>
    Public Sub AddQueryParentChildRemove()
        Dim S = Store.Create(True, False)
        Dim F As New Folder("a"), N1 As New Note("one"), N2 As New Note("two")
        S.Add(F)
        S.Add(N1, F)
        S.Add(N2)
        Assert.Equal(2, S.GetObjects(Of Note)(True).Count)
        Assert.Single(S.GetObjects(Of Note)(False))
        Assert.Same(N1, S.GetFirstObject(Of Note)(F))
        Assert.Same(F, S.GetParent(N1))
        Assert.Same(N1, S.GetObjectById(S.GetObjectId(N1)))
        Assert.True(S.Remove(F))
        Assert.False(S.IsInStore(N1))
        Assert.True(S.IsInStore(N2))
    End Sub

    <Fact>
    Public Sub PersistentItemsComeBackInANewStore()
        Dim Dir = Directory.CreateTempSubdirectory("belviro")
        Try
            Dim S1 = Store.Create(True, False, New JsonNodeStore(Dir))
            Dim F As New Folder("docs")
            S1.AddPersistent(F)
            S1.AddPersistent(New Note("kept"), F)
            Assert.True(Wait.Until(Function() Dir.GetFiles.Length = 2))

            Dim S2 = Store.Create(True, False, New JsonNodeStore(Dir))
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
            Dim LastId = S1.GetObjectId(Last).ToString.ToUpperInvariant
            Assert.True(Wait.Until(Function() Dir.GetFiles.Any(Function(F) F.Name.Contains(LastId))))
            Thread.Sleep(100)
            Dim S2 = Store.Create(True, False, New JsonNodeStore(Dir))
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
            Dim L = Store.Message_LoadPersistentItemFailed.CreateListener(Sub(e) If e.LoadError.Message.Contains("readme.txt") Then Failed = e.LoadError)
            Dim S = Store.Create(True, False, New JsonNodeStore(Dir))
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
        Dim L1 = Store.Message_ItemAdded.CreateListener(S, Sub(e) Got.Enqueue("added"))
        Dim L2 = Store.Message_ItemChanged.CreateListener(S, Sub(e) Got.Enqueue("changed"))
        Dim L3 = Store.Message_ItemRemoved.CreateListener(S, Sub(e) Got.Enqueue("removed"))
        Other.Add(New Note("elsewhere"))
        Dim N As New Note("n")
        S.Add(N)
        N.RaiseChanged()
        S.Remove(N)
        Assert.True(Wait.Until(Function() Got.Count >= 3))
        Thread.Sleep(100)
        ' Messages go out on the store's event threads, so their order is not fixed.
        Assert.Equal({"added", "changed", "removed"}, Got.OrderBy(Function(x) x))
        GC.KeepAlive(L1) : GC.KeepAlive(L2) : GC.KeepAlive(L3)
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
        Using S.UsingLockContext()
            N.RaiseChanged()
            S.Exchange(N, X)
        End Using
        Assert.True(Wait.Until(Function() Count > 0))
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
            Added = Task.Run(Sub() S.Add(New Note("late")))
            Thread.Sleep(100)
            Assert.False(Added.IsCompleted)
            Assert.Empty(S.GetObjects(Of Note)())
        End Using
        Assert.True(Added.Wait(5000))
        Assert.False(S.IsInLock())
        Using S.UsingLockContext()
            Dim Ex As Exception = Nothing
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
        Dim Changes = Source.GetChanges(0)
        Replica.ApplyChanges(Changes)
        Dim P2 = Replica.GetSingleObject(Of Folder)()
        Assert.Equal("a", Replica.GetSingleObject(Of Note)(P2).Text)
        Assert.Throws(Of InvalidOperationException)(Sub() Source.ApplyChanges(Changes))
        Source.Remove(P)
        Replica.ApplyChanges(Source.GetChanges(Changes.LastVersion))
        Assert.Empty(Replica.GetObjects(Of Note)(True))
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
            Dim Id = Kept.Name.Split("_"c)(2).Replace(".json", "")
            Kept.MoveTo(Path.Combine(Dir.FullName, $"{Id}_Note.json"))
            File.WriteAllText(Path.Combine(Dir.FullName, "damaged.json"), "{")
            Dim S2 = Store.Create(True, False, New JsonNodeStore(Dir, JsonNodeStore.DamagedNodesOnLoadBehavior.DeleteAndIgnore))
            Assert.Equal("kept", S2.GetSingleObject(Of Note)().Text)
            Assert.False(File.Exists(Path.Combine(Dir.FullName, "damaged.json")))
        Finally
            Dir.Delete(True)
        End Try
    End Sub

End Class
