Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports BelviRo.Collections
Imports BelviRo.Extensions

Public Class CollectionTests

    <Fact>
    Public Sub SkipListKeepsKeysInOrder()
        Dim L As New SkipList(Of Integer, String)(1000)
        For Each K In {50, 10, 40, 20, 30}
            L.Add(K, $"v{K}")
        Next
        ' Enumeration returns the keys in ascending order, whatever order they were added in.
        Assert.Equal({10, 20, 30, 40, 50}, L.Select(Function(N) N.Key))
        Assert.Equal("v30", L(30))
        Assert.True(L.Remove(30))
        Assert.False(L.ContainsKey(30))
        Dim Node As SkipListNode(Of Integer, String) = Nothing
        ' With 30 removed, the next greater key is 40, and 40 now links back to 20.
        Assert.True(L.TryGetNodeGreaterThan(30, Node))
        Assert.Equal(40, Node.Key)
        Assert.Equal(20, Node.PreviousNode.Key)
        Assert.Equal(10, L.First.Key)
        Assert.Equal(50, L.Last.Key)
        Assert.Equal(4, L.Count)
        ' No key is smaller than the first key, 10, so the lookup fails.
        Assert.False(L.TryGetNodeLessThan(10, Node))
        Dim Cleared = L.First
        L.Clear()
        ' A node taken before Clear no longer belongs to the list, so removing it throws.
        Assert.Throws(Of ArgumentException)(Sub() L.Remove(Cleared))
        Assert.Equal(0, L.Count)
    End Sub

    <Fact>
    Public Sub CircularBitArrayShiftsAndWraps()
        Dim B As New CircularBitArray(4)
        B.Set(0, True)
        ' Shifting by one toward the end with False inserted turns {T,F,F,F} into {F,T,F,F}.
        B.CircularShift(CircularBitArray.Directions.InsertAtBeginning0, 1, False)
        Assert.Equal({False, True, False, False}, Enumerable.Range(0, 4).Select(Function(i) B.Get(i)))
        ' Inserting two True bits at the end pushes the first two bits out: {F,T,F,F} becomes
        ' {F,F,T,T}.
        B.CircularShift(CircularBitArray.Directions.InsertAtEnd, 2, True)
        Assert.Equal({False, False, True, True}, Enumerable.Range(0, 4).Select(Function(i) B.Get(i)))
        ' The copy is longer than the source, and its two new bits take the True fill value.
        Dim Longer As New CircularBitArray(B, 6, True)
        Assert.Equal({False, False, True, True, True, True}, Enumerable.Range(0, 6).Select(Function(i) Longer.Get(i)))
        ' Index 4 is past the end of a 4-bit array.
        Assert.Throws(Of ArgumentException)(Function() B.Get(4))
    End Sub

    <Fact>
    Public Sub ExpiringCollectionsForgetOldEntries()
        Dim D As New ExpiringDictionary(Of String, Integer)(TimeSpan.FromMilliseconds(100))
        Dim Expired As New List(Of String)
        AddHandler D.ItemExpired, Sub(s, e) Expired.Add(e.Key)
        ' Set returns True when the key is new and False when it overwrites an existing value.
        Assert.True(D.Set("a", 1))
        Assert.False(D.Set("a", 2))
        Assert.Equal(2, D("a"))
        Thread.Sleep(150)
        ' The test expects "a" to be gone and reported through ItemExpired once a later Set runs
        ' after its 100 ms lifetime.
        D.Set("b", 3)
        Assert.False(D.ContainsKey("a"))
        Assert.Equal({"a"}, Expired)
        Thread.Sleep(150)
        ' "b" has expired by now, so adding it again is accepted and stores the new value.
        D.Add(New KeyValuePair(Of String, Integer)("b", 4))
        Assert.Equal(4, D("b"))
        Dim H As New ExpiringHashSet(Of String)(TimeSpan.FromMilliseconds(100))
        Assert.True(H.Add("x"))
        Assert.False(H.Add("x"))
        Assert.True(H.Contains("x"))
        Thread.Sleep(150)
        Assert.False(H.Contains("x"))
    End Sub

    ''' <summary>
    ''' NoInlining keeps the new object out of the test method's frame, which leaves no reference
    ''' that could stop it from being collected.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Shared Sub AddGarbage(L As WeakList(Of Object))
        L.Add(New Object)
    End Sub

    <Fact>
    Public Sub WeakListDropsCollectedItems()
        Dim L As New WeakList(Of Object)
        Dim Kept As New Object
        L.Add(Kept)
        AddGarbage(L)
        GC.Collect() : GC.WaitForPendingFinalizers()
        ' Cleanup drops the entry whose object was collected, leaving only Kept.
        L.Cleanup()
        Assert.Equal(1, L.Count)
        Assert.Same(Kept, L(0))
        Assert.True(L.Remove(Kept))
        ' KeepAlive keeps Kept reachable up to here, so the collection above cannot take it.
        GC.KeepAlive(Kept)
    End Sub

    <Fact>
    Public Sub SynchronizeAndSortInPlace()
        Dim Target As New List(Of String) From {"b1", "c1", "x1"}
        ' Items are matched by their first letter: b and c are matched, x has no match and is
        ' removed, and a is added. The target ends with the source's values in the source's order.
        Target.Synchronize({"a2", "b2", "c2"}, True, Function(S) S.Substring(0, 1), False)
        Assert.Equal({"a2", "b2", "c2"}, Target)
        Dim O As New ObservableCollection(Of Integer)({3, 1, 2})
        O.SortInPlace(Function(i) i)
        Assert.Equal({1, 2, 3}, O)
        O.SortInPlace(SortOrders.Descending, Function(i) i)
        Assert.Equal({3, 2, 1}, O)
    End Sub

End Class
