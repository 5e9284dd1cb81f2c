Imports System.Collections.ObjectModel

Namespace Extensions
''' <summary>
'''  Provides extensions to collection classes and interfaces.
''' </summary>
Public Module CollectionExtension
    ''' <summary>
    '''  Sorts the collection in place.
    ''' </summary>
    ''' <typeparam name="T">The type of element in the collection.</typeparam>
    ''' <typeparam name="TKey">The type of key used for comparision.</typeparam>
    ''' <param name="Collection">The collection to be sorted.</param>
    ''' <param name="SortOrder">Sort order, either <see cref="SortOrders.Ascending"/> or <see cref="SortOrders.Descending"/>.</param>
    ''' <param name="KeyFunc">A function that returns a <see cref="IComparable{TKey}"/> serving as sort key.</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SortInPlace(Of T, TKey As IComparable(Of TKey))(Collection As ObservableCollection(Of T), SortOrder As SortOrders, KeyFunc As Func(Of T, TKey))
        ' Adjacent-swap bubble sort. Each outer pass carries the largest remaining key (the
        ' smallest, for descending) up to index c, so every index above c is already final. Moving
        ' the item at d to d - 1 swaps two neighbours, and ObservableCollection raises one Move
        ' notification per swap rather than a reset. An empty collection skips the loop. Example,
        ' ascending, keys 3,1,2: the pass with c = 2 gives 1,3,2 and then 1,2,3, and the pass with
        ' c = 1 makes no move.
        For c As Integer = Collection.Count - 1 To 0 Step -1
            For d As Integer = 1 To c
                If SortOrder = SortOrders.Ascending Then
                    ' Only a strictly greater key swaps, so items with equal keys keep their
                    ' relative order. KeyFunc runs twice per comparison, and there are up to
                    ' n(n-1)/2 comparisons.
                    If KeyFunc(Collection(d - 1)).CompareTo(KeyFunc(Collection(d))) > 0 Then Collection.Move(d, d - 1)
                Else
                    ' Only a strictly smaller key swaps, so equal keys keep their order here as
                    ' well.
                    If KeyFunc(Collection(d - 1)).CompareTo(KeyFunc(Collection(d))) < 0 Then Collection.Move(d, d - 1)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    '''  Sorts the collection in place in ascending order.
    ''' </summary>
    ''' <typeparam name="T">The type of element in the collection.</typeparam>
    ''' <typeparam name="TKey">The type of key used for comparision.</typeparam>
    ''' <param name="Collection">The collection to be sorted.</param>
    ''' <param name="KeyFunc">A function that returns a <see cref="IComparable{TKey}"/> serving as sort key.</param>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub SortInPlace(Of T, TKey As IComparable(Of TKey))(Collection As ObservableCollection(Of T), KeyFunc As Func(Of T, TKey))
        ' Same adjacent-swap pass as the overload above, fixed to ascending order. Equal keys keep
        ' their order.
        For c As Integer = Collection.Count - 1 To 0 Step -1
            For d As Integer = 1 To c
                If KeyFunc(Collection(d - 1)).CompareTo(KeyFunc(Collection(d))) > 0 Then Collection.Move(d, d - 1)
            Next
        Next
    End Sub

    ''' <summary>
    '''  Specifies the sort order for ascending or descending.
    ''' </summary>
    Public Enum SortOrders
        ''' <summary>
        '''  Ascending order (low to high).
        ''' </summary>
        Ascending

        ''' <summary>
        '''  Descending order (high to low).
        ''' </summary>
        Descending
    End Enum

    ''' <summary>
    '''  Synchronizes two <see cref="IList"/> instances.
    ''' </summary>
    ''' <param name="AList">The list to be synchronized.</param>
    ''' <param name="SynchronizeWith">The list to synchronize with.</param>
    ''' <param name="SyncExisting"><see langword="True"/> to make existing items in <paramref name="AList"/> identical to
    ''' the corresponding items (as identified by <paramref name="KeyFunc"/>) in <paramref name="SynchronizeWith"/></param>
    ''' <param name="KeyFunc">The key function used to identify corresponding items in the list.</param>
    ''' <param name="DisposeRemoved">Whether the removed item should be disposed,
    ''' when the underlying object is an <see cref="IDisposable"/>.</param>
    ''' <remarks>
    ''' Any item in <paramref name="AList"/> not in <paramref name="SynchronizeWith"/> will be removed,
    ''' then any item in <paramref name="SynchronizeWith"/> not in <paramref name="AList"/> will be added
    ''' to <paramref name="AList"/>.
    ''' </remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub Synchronize(AList As IList, SynchronizeWith As IEnumerable, SyncExisting As Boolean, KeyFunc As Func(Of Object, String), Optional DisposeRemoved As Boolean = True)
        Dim comparer As New StrictKeyEqualityComparer(Of Object, String)(KeyFunc)

        ' Cast is lazy, so strongTypeList reads the live contents of AList each time it is
        ' enumerated. In the second loop it therefore sees the removals and every item added
        ' there.
        Dim strongTypeList As IEnumerable(Of Object) = AList.Cast(Of Object)
        Dim strongTypeSync As IEnumerable(Of Object) = SynchronizeWith.Cast(Of Object)

        ' Walks backwards so that RemoveAt only shifts items already visited. Keys are compared
        ' with the String = operator, so Option Compare decides case sensitivity, and a Nothing
        ' key matches an empty one.
        For c As Integer = AList.Count - 1 To 0 Step -1
            ' EqualItem is a deferred query. Any and First each enumerate SynchronizeWith again
            ' and call KeyFunc on AList(c) once per source item. With duplicate source keys, the
            ' first match wins.
            Dim EqualItem = strongTypeSync.Where(Function(Item2) KeyFunc(AList(c)) = KeyFunc(Item2))
            If EqualItem.Any Then
                ' The replaced item is not disposed, whatever DisposeRemoved says.
                If SyncExisting Then AList(c) = EqualItem.First
            Else
                ' The reference is taken before RemoveAt drops the item from the list, and
                ' disposal comes only after the item has left the list.
                Dim disposable = TryCast(AList(c), IDisposable)
                AList.RemoveAt(c)
                If DisposeRemoved AndAlso disposable IsNot Nothing Then disposable.Dispose()
            End If
        Next

        ' i is the index of obj in SynchronizeWith and grows for every source item, added or not.
        ' A missing item is inserted at that same index, which keeps source order only if the kept
        ' items already appear in source order. Past the end of the list it is appended.
        Dim i As Integer = 0
        For Each obj In SynchronizeWith
            ' Because the list is checked live, a later source item whose key was just added is
            ' skipped.
            If Not strongTypeList.Any(Function(Item1) KeyFunc(Item1) = KeyFunc(obj)) Then
                If AList.Count <= i Then
                    AList.Add(obj)
                Else
                    AList.Insert(i, obj)
                End If
            End If
            i += 1
        Next
    End Sub

    ''' <summary>
    '''  Synchronizes two <see cref="IList{T}"/> instances.
    ''' </summary>
    ''' <param name="AList">The list to be synchronized.</param>
    ''' <param name="SynchronizeWith">The list to synchronize with.</param>
    ''' <param name="SyncExisting"><see langword="True"/> to make existing items in <paramref name="AList"/>
    ''' identical to the corresponding items (as identified by <paramref name="KeyFunc"/>) in
    ''' <paramref name="SynchronizeWith"/></param>
    ''' <param name="KeyFunc">The key function used to identify corresponding items in the list.</param>
    ''' <param name="DisposeRemoved">Whether the removed item should be disposed,
    ''' when the underlying object is an <see cref="IDisposable"/>.</param>
    ''' <remarks>
    ''' Any item in <paramref name="AList"/> not in <paramref name="SynchronizeWith"/> will be removed,
    ''' then any item in <paramref name="SynchronizeWith"/> not in <paramref name="AList"/> will be added
    ''' to <paramref name="AList"/>.
    ''' </remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub Synchronize(Of T)(AList As IList(Of T), SynchronizeWith As IEnumerable(Of T), SyncExisting As Boolean, KeyFunc As Func(Of T, String), Optional DisposeRemoved As Boolean = True)
        Dim comparer As New StrictKeyEqualityComparer(Of T, String)(KeyFunc)

        ' Walks backwards for the same reason as the non-generic overload: removal only shifts
        ' indexes already visited.
        For c As Integer = AList.Count - 1 To 0 Step -1
            Dim EqualItem = SynchronizeWith.Where(Function(Item2) KeyFunc(AList(c)) = KeyFunc(Item2))
            If EqualItem.Any Then
                ' Replaces the item without disposing the old one.
                If SyncExisting Then AList(c) = EqualItem.First
            Else
                Dim disposable = TryCast(AList(c), IDisposable)
                AList.RemoveAt(c)
                If DisposeRemoved AndAlso disposable IsNot Nothing Then disposable.Dispose()
            End If
        Next

        ' Same positioning rule as the non-generic overload: insert at the source index, or append
        ' past the end.
        Dim i As Integer = 0
        For Each obj In SynchronizeWith
            ' AList is enumerated live, so with duplicate source keys only the first item is
            ' added.
            If Not AList.Any(Function(Item1) KeyFunc(Item1) = KeyFunc(obj)) Then
                If AList.Count <= i Then
                    AList.Add(obj)
                Else
                    AList.Insert(i, obj)
                End If
            End If
            i += 1
        Next
    End Sub

    ''' <summary>
    '''  The action used to update the corresponding items.
    ''' </summary>
    ''' <typeparam name="T">The type of element within the collection.</typeparam>
    ''' <param name="ToUpdate">The item within the collection to update.</param>
    ''' <param name="UpdateFrom">The item supplying the value to update from.</param>
    ''' <returns>The updated item.</returns>
    Public Delegate Function UpdateExistingAction(Of T)(ToUpdate As T, UpdateFrom As T) As T

    ''' <summary>
    '''  Synchronizes two <see cref="IList(Of T)"/> instances.
    ''' </summary>
    ''' <typeparam name="T">The type of element within the collection. Must be class.</typeparam>
    ''' <param name="AList">The list to be synchronized.</param>
    ''' <param name="SynchronizeWith">The list to synchronize with.</param>
    ''' <param name="KeyFunc">The key function used to identify corresponding items in the list.</param>
    ''' <param name="UpdateFunc">The action that is called to update an item in <paramref name="AList"/>.</param>
    ''' <param name="DisposeRemoved">Whether the removed item should be disposed,
    ''' when the underlying object is an <see cref="IDisposable"/>.</param>
    ''' <remarks>
    ''' Any item in <paramref name="AList"/> not in <paramref name="SynchronizeWith"/> will be removed,
    ''' then any item in <paramref name="SynchronizeWith"/> not in <paramref name="AList"/> will be added
    ''' to <paramref name="AList"/>.
    ''' </remarks>
    <Runtime.CompilerServices.Extension()>
    Public Sub Synchronize(Of T As Class)(AList As IList(Of T), SynchronizeWith As IEnumerable(Of T), KeyFunc As Func(Of T, String), UpdateFunc As UpdateExistingAction(Of T), Optional DisposeRemoved As Boolean = True)
        Dim comparer As New StrictKeyEqualityComparer(Of T, String)(KeyFunc)

        For c As Integer = AList.Count - 1 To 0 Step -1
            Dim EqualItem = SynchronizeWith.Where(Function(Item2) KeyFunc(AList(c)) = KeyFunc(Item2))
            If EqualItem.Any Then
                ' UpdateFunc may change ToUpdate in place and return it, or return another
                ' instance.
                Dim UpdateResult = UpdateFunc(AList(c), EqualItem.First)
                ' Assigning only when the reference differs avoids a needless set, which on an
                ' ObservableCollection would raise a Replace notification. The T As Class
                ' constraint is what allows the IsNot reference test. An instance that is swapped
                ' out is not disposed.
                If UpdateResult IsNot AList(c) Then AList(c) = UpdateResult
            Else
                Dim disposable = TryCast(AList(c), IDisposable)
                AList.RemoveAt(c)
                If DisposeRemoved AndAlso disposable IsNot Nothing Then disposable.Dispose()
            End If
        Next

        Dim i As Integer = 0
        For Each obj In SynchronizeWith
            If Not AList.Any(Function(Item1) KeyFunc(Item1) = KeyFunc(obj)) Then
                If AList.Count <= i Then
                    AList.Add(obj)
                Else
                    AList.Insert(i, obj)
                End If
            End If
            i += 1
        Next
    End Sub

    ''' <summary>
    '''  Synchronizes two different lists, replacing any item within the target list with the source list.
    ''' </summary>
    ''' <typeparam name="TSyncTarget">The type of items in the target list.</typeparam>
    ''' <typeparam name="TSyncSource">The type of items in the source list.</typeparam>
    ''' <param name="SyncTarget">The target list to be synchronized.</param>
    ''' <param name="SyncTargetKeyFunc">The function to return an identifying key from <paramref name="SyncTarget"/>.</param>
    ''' <param name="SyncSource">The source list to synchronize with.</param>
    ''' <param name="SyncSourceKeyFunc">The function to return an identifying key from <paramref name="SyncSource"/>.</param>
    ''' <param name="SpawnTargetItem">The function used to return an instance of <typeparamref name="TSyncTarget"/> from <typeparamref name="TSyncSource"/>.</param>
    ''' <param name="SynchronizeExisting"><see langword="True"/> to force existing item as identified by <paramref name="SyncTargetKeyFunc"/>/<paramref name="SyncSourceKeyFunc"/> to replace the value in <paramref name="SyncTarget"/>,
    ''' using the instance returned by <paramref name="SpawnTargetItem"/>; otherwise, <see langword="False"/> (default).</param>
    ''' <param name="DisposeRemoved">Whether the removed item should be disposed,
    ''' when the underlying object is an <see cref="IDisposable"/>.</param>
    ''' <remarks>
    ''' <para>
    ''' Any item in <paramref name="SyncTarget"/> with no correspondending key in <paramref name="SyncSource"/>
    ''' will be removed, then any item in <paramref name="SyncSource"/> with no corresponding item in
    ''' <paramref name="SyncTarget"/> will be added to <paramref name="SyncTarget"/>.
    ''' </para>
    ''' </remarks>
    <Runtime.CompilerServices.Extension()>
    Public Sub Synchronize(Of TSyncTarget, TSyncSource)(SyncTarget As IList(Of TSyncTarget), SyncTargetKeyFunc As Func(Of TSyncTarget, String),
                                                        SyncSource As IEnumerable(Of TSyncSource), SyncSourceKeyFunc As Func(Of TSyncSource, String),
                                                        SpawnTargetItem As Func(Of TSyncSource, TSyncTarget), Optional SynchronizeExisting As Boolean = False,
                                                        Optional DisposeRemoved As Boolean = True)
        Dim comparer As New StrictKeyEqualityComparer(Of TSyncTarget, String)(SyncTargetKeyFunc)

        For i As Integer = SyncTarget.Count - 1 To 0 Step -1 'Delete
            Dim EqualItem = SyncSource.Where(Function(Item2) SyncTargetKeyFunc(SyncTarget(i)) = SyncSourceKeyFunc(Item2))
            If EqualItem.Any Then
                ' When SynchronizeExisting is True, every matched item is replaced by a fresh
                ' spawn, and the old target item is not disposed.
                If SynchronizeExisting Then SyncTarget(i) = SpawnTargetItem(EqualItem.First)
            Else
                Dim disposable = TryCast(SyncTarget(i), IDisposable)
                SyncTarget.RemoveAt(i)
                If DisposeRemoved AndAlso disposable IsNot Nothing Then disposable.Dispose()
            End If
        Next

        ' The lookup is built once, after removal, so it holds only the kept keys. Items added
        ' below never enter it, so two source items sharing a new key are both added. New items go
        ' to the end, not to their source position.
        Dim target = SyncTarget.ToLookup(Function(T) SyncTargetKeyFunc(T))
        Dim source = From S In SyncSource Where Not target.Contains(SyncSourceKeyFunc(S))

        For Each s In source
            ' SpawnTargetItem is called once per added item, and its result is added as returned.
            SyncTarget.Add(SpawnTargetItem(s))
        Next
    End Sub

    ''' <summary>
    '''  Synchronizes two different lists, replacing or performing an action on any existing items for the target list with the source list.
    ''' </summary>
    ''' <typeparam name="TSyncTarget">The type of items in the target list.</typeparam>
    ''' <typeparam name="TSyncSource">The type of items in the source list.</typeparam>
    ''' <param name="SyncTarget">The target list to be synchronized.</param>
    ''' <param name="SyncTargetKeyFunc">The function to return an identifying key from <paramref name="SyncTarget"/>.</param>
    ''' <param name="SyncSource">The source list to synchronize with.</param>
    ''' <param name="SyncSourceKeyFunc">The function to return an identifying key from <paramref name="SyncSource"/>.</param>
    ''' <param name="SpawnTargetItem">The function called to return an instance of <typeparamref name="TSyncTarget"/> from <typeparamref name="TSyncSource"/>; used for adding actions.</param>
    ''' <param name="SynchronizeExistingAction">An <see cref="Action"/> to be called to modify the existing value in <paramref name="SyncTarget"/>, with the new value
    ''' (from <typeparamref name="TSyncSource"/>) in the first parameter and the corresponding item in <paramref name="SyncTarget"/> in the second parameter.</param>
    ''' <param name="DisposeRemoved">Whether the removed item should be disposed,
    ''' when the underlying object is an <see cref="IDisposable"/>.</param>
    ''' <remarks>
    ''' <para>
    ''' Any item in <paramref name="SyncTarget"/> with no correspondending key in <paramref name="SyncSource"/>
    ''' will be removed, then any item in <paramref name="SyncSource"/> with no corresponding item in
    ''' <paramref name="SyncTarget"/> will be added to <paramref name="SyncTarget"/>.
    ''' </para>
    ''' <para>
    ''' Existing items are not guaranteed to be disposed, not even for a new instance supplied by 
    ''' <paramref name="SynchronizeExistingAction"/>, unless explicitly specified in the action.
    ''' </para>
    ''' </remarks>
    <Runtime.CompilerServices.Extension()>
    Public Sub Synchronize(Of TSyncTarget, TSyncSource)(SyncTarget As IList(Of TSyncTarget), SyncTargetKeyFunc As Func(Of TSyncTarget, String),
                                                        SyncSource As IEnumerable(Of TSyncSource), SyncSourceKeyFunc As Func(Of TSyncSource, String),
                                                        SpawnTargetItem As Func(Of TSyncSource, TSyncTarget), SynchronizeExistingAction As Action(Of TSyncSource, TSyncTarget), Optional DisposeRemoved As Boolean = True)
        Dim comparer As New StrictKeyEqualityComparer(Of TSyncTarget, String)(SyncTargetKeyFunc)

        For i As Integer = SyncTarget.Count - 1 To 0 Step -1 'Delete
            Dim EqualItem = SyncSource.Where(Function(Item2) SyncTargetKeyFunc(SyncTarget(i)) = SyncSourceKeyFunc(Item2))
            If EqualItem.Any Then
                ' Arguments go source first, target second. The target item keeps its slot. For a
                ' value-type TSyncTarget the action receives a copy, and nothing is written back
                ' into SyncTarget.
                SynchronizeExistingAction(EqualItem.First, SyncTarget(i))
            Else
                Dim disposable = TryCast(SyncTarget(i), IDisposable)
                SyncTarget.RemoveAt(i)
                If DisposeRemoved AndAlso disposable IsNot Nothing Then disposable.Dispose()
            End If
        Next

        ' Same one-time lookup as the overload above: duplicate new source keys are all added, and
        ' every addition goes to the end.
        Dim target = SyncTarget.ToLookup(Function(T) SyncTargetKeyFunc(T))
        Dim source = From S In SyncSource Where Not target.Contains(SyncSourceKeyFunc(S))

        For Each s In source
            SyncTarget.Add(SpawnTargetItem(s))
        Next
    End Sub
End Module
End Namespace
