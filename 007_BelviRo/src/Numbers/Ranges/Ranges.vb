Imports BelviRo.Collections
Imports BelviRo.Disposable
Imports BelviRo.Numbers.Ranges
Imports System.Collections
Imports System.Collections.Generic

Namespace Numbers.Ranges

    ''' <summary>
    ''' This represents a set of 0 or more non-intersecting Range objects retaining the properties of its enumerator, Range objects.
    ''' </summary>
    ''' <seealso cref="IEnumerable" />
    ''' <seealso cref="IEnumerable(Of Range(Of TValue))" />
    ''' <seealso cref="IDisposableSafe" />
    <DebuggerDisplay("{ToString()}")>
    Public Class Ranges(Of TValue As IComparable(Of TValue))
        Implements IEnumerable(Of Range(Of TValue))
        Implements IDisposableSafe

        Private ReadOnly _DisposableSafe As DisposableSafe
        ''' <summary>
        ''' Stored ranges never intersect each other. AddToSelf and SubtractFromSelf freeze the
        ''' ranges they store and unfreeze the ones they remove.
        ''' </summary>
        Private ReadOnly _Ranges As SkipList(Of RangeKey(Of TValue), Range(Of TValue))

        ''' <summary>
        ''' Gets or sets a value that determines if when adding new ranges, adjacent existing ranges will be merged.
        ''' </summary>
        Public Property MergeAdjacent As Boolean = True

        ''' <summary>
        ''' Gets the number of ranges in the set.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                ' This counts disjoint ranges, not values: 0..9 and 20..29 count as 2.
                Return _Ranges.Count
            End Get
        End Property

        ''' <summary>
        ''' Creates a new range set with 0 ranges.
        ''' </summary>
        Public Sub New()
            _DisposableSafe = New DisposableSafe(Me, Nothing)
            _Ranges = New SkipList(Of RangeKey(Of TValue), Range(Of TValue))(65536)
        End Sub

        ''' <summary>
        ''' Creates a new range set with 0 ranges having the specified Capacity.
        ''' </summary>
        ''' <param name="Capacity">The number of ranges this set will be capable of holding.</param>
        Public Sub New(ByVal Capacity As Long)
            _DisposableSafe = New DisposableSafe(Me, Nothing)
            _Ranges = New SkipList(Of RangeKey(Of TValue), Range(Of TValue))(Capacity)
        End Sub

        ''' <summary>
        ''' Creates a new range set with 0 ranges and then adds to 
        ''' ranges into it based on values of the specified range set;
        ''' </summary>
        ''' <param name="Ranges"></param>
        Public Sub New(ByVal Ranges As Ranges(Of TValue))
            ' The source ranges already don't intersect, so the clones go straight into the skip
            ' list without the merge pass. The new set starts with MergeAdjacent True, whatever
            ' the source's setting.
            Me.New()

            For Each Range As Range(Of TValue) In Ranges

                'We're going to clone so we store a separate
                'instance of the range for this set.
                Dim NewRange As Range(Of TValue) = DirectCast(Range.Clone(), Range(Of TValue))

                _Ranges.Add(New RangeKey(Of TValue)(NewRange), NewRange)
            Next
        End Sub

        ''' <summary>
        ''' Creates a new range set with 0 ranges having the specified Capacity 
        ''' and then adds to 
        ''' ranges into it based on values of the specified range set;
        ''' </summary>
        ''' <param name="Ranges">This set of ranges will be used to add to this set.</param>
        ''' <param name="Capacity">The number of ranges this set will be capable of holding.</param>
        Public Sub New(ByVal Ranges As Ranges(Of TValue), ByVal Capacity As Long)
            ' Same as the copy above, but with the given capacity; no merging is done.
            Me.New(Capacity)

            For Each Range As Range(Of TValue) In Ranges

                'We're going to clone so we store a separate
                'instance of the range for this set.
                Dim NewRange As Range(Of TValue) = DirectCast(Range.Clone(), Range(Of TValue))

                _Ranges.Add(New RangeKey(Of TValue)(NewRange), NewRange)
            Next
        End Sub

        ''' <summary>
        ''' Creates a new range set with 0 ranges and then adds to 
        ''' ranges into it based on values of the specified ranges enumerable;
        ''' </summary>
        ''' <param name="Ranges">This enumerable of ranges will be used to add to this set.</param>
        Public Sub New(ByVal Ranges As IEnumerable(Of Range(Of TValue)))
            ' Goes through AddToSelf, so overlapping or duplicate input ranges are merged.
            Me.New()
            AddToSelf(Ranges)
        End Sub

        ''' <summary>
        ''' Creates a new range set with 0 ranges having the specified Capacity and then adds to 
        ''' ranges into it based on values of the specified ranges enumerable;
        ''' </summary>
        ''' <param name="Ranges">This enumerable of ranges will be used to add to this set.</param>
        ''' <param name="Capacity">The number of ranges this set will be capable of holding.</param>
        Public Sub New(ByVal Ranges As IEnumerable(Of Range(Of TValue)), ByVal Capacity As Long)
            Me.New(Capacity)
            AddToSelf(Ranges)
        End Sub

        ''' <summary>
        ''' Creates a new range set with 0 ranges and then adds to 
        ''' a single range into it based a value of the specified range;
        ''' </summary>
        ''' <param name="Range">This range value will be used to add to this set.</param>
        Public Sub New(ByVal Range As Range(Of TValue))
            Me.New()
            AddToSelf(Range)
        End Sub

        ''' <summary>
        ''' Creates a new range set with 0 ranges having the specified Capacity and then 
        ''' adds to a single range into it based on a value of the specified range;
        ''' </summary>
        ''' <param name="Range">This range value will be used to add to this set.</param>
        ''' <param name="Capacity">The number of ranges this set will be capable of holding.</param>
        Public Sub New(ByVal Range As Range(Of TValue), ByVal Capacity As Long)
            Me.New(Capacity)
            AddToSelf(Range)
        End Sub

        ''' <summary>
        ''' Enumerates over each intersecting range between this set and the specified range.
        ''' </summary>
        ''' <param name="Range">The range to find intersections of.</param>
        ''' <returns>An enumerable of ranges</returns>
        Private Iterator Function FindIntersectingRanges(ByVal Range As Range(Of TValue)) As IEnumerable(Of SkipListNode(Of RangeKey(Of TValue), Range(Of TValue)))

            ' Yields nothing when no node is found for the key. Otherwise it yields that node,
            ' walks left, then walks right, stopping at the first neighbour that doesn't
            ' intersect. The output is not in ascending order.
            Dim CurrentRangeKey As New RangeKey(Of TValue)(Range)
            Dim CurrentRangeNode As SkipListNode(Of RangeKey(Of TValue), Range(Of TValue)) = Nothing

            'If the range doesn't exist, well we have to make sure if we return there's something at this index...
            If Not _Ranges.TryGetNode(CurrentRangeKey, CurrentRangeNode, Nothing) Then Exit Function

            Yield CurrentRangeNode

            'Look to LEFT of this node (which will only be a node owned by this range) to see if next range node left intersects.
            Dim PreviousNodeRangeNode As SkipListNode(Of RangeKey(Of TValue), Range(Of TValue)) = CurrentRangeNode.PreviousNode
            While PreviousNodeRangeNode IsNot Nothing AndAlso PreviousNodeRangeNode.Value.IsIntersecting(Range)
                Yield PreviousNodeRangeNode
                PreviousNodeRangeNode = PreviousNodeRangeNode.PreviousNode
            End While

            'Look to RIGHT of this node (which will only be a node owned by this range) to see if next range node right intersects.
            Dim NextNodeRangeNode As SkipListNode(Of RangeKey(Of TValue), Range(Of TValue)) = CurrentRangeNode.NextNode
            While NextNodeRangeNode IsNot Nothing AndAlso NextNodeRangeNode.Value.IsIntersecting(Range)
                Yield NextNodeRangeNode
                NextNodeRangeNode = NextNodeRangeNode.NextNode
            End While

        End Function

        ''' <summary>
        ''' Adds the specified range set to this range set.
        ''' </summary>
        ''' <param name="Range">The Range to add to this set.</param>
        Public Sub AddToSelf(ByVal Range As Range(Of TValue))

            ' OK, so first we clone the range we're adding. OMG, do we change it, or just add the original object 
            ' to this range? Why? Why shouldn't we use the original in the case of it being joined at the ends?
            ' We don't want to change anything other than this instance... but we do want to store a range object
            ' that this class owns.
            Dim ClonedRange As Range(Of TValue) = DirectCast(Range.Clone, Range(Of TValue))

            Dim NewAddedRangeNode As SkipListNode(Of RangeKey(Of TValue), Range(Of TValue))
            ' Turned into a list before the loop, because the loop removes nodes whose neighbour
            ' links the lazy walk would still read.
            Dim IntersectingRanges As List(Of SkipListNode(Of RangeKey(Of TValue), Range(Of TValue))) = FindIntersectingRanges(ClonedRange).ToList
            For Each RangeNode As SkipListNode(Of RangeKey(Of TValue), Range(Of TValue)) In IntersectingRanges

                ' Each overlapping stored range is absorbed into the clone before its node is
                ' removed, so the clone ends up covering all of them. Example: stored 0..5 and
                ' 8..12, adding 4..9 gives 0..12.
                ClonedRange.AddToSelf(RangeNode.Value)
                RangeNode.Value.IsFrozen = False
                _Ranges.Remove(RangeNode)

            Next

            'Then we add the cloned range and its definitely non-intersecting
            'aspect to this range list
            NewAddedRangeNode = _Ranges.Add(New RangeKey(Of TValue)(ClonedRange), ClonedRange)

            'Check to see if the new range is supposed to be adjacent to other ranges. (i.e. 0-4 and 5-9)
            'If so, merge them as designed and known by this object's MergeAdjacent property.
            If MergeAdjacent Then

                ' Neighbours are read after the insert; once the overlaps are absorbed, only these
                ' two can be adjacent. Example: stored 0..4 and 10..14, adding 5..9 gives 0..14.
                ' ClonedRange stays unfrozen until the end because merging changes Last through
                ' the Length setter, which throws on a frozen range.
                Dim LeftNode As SkipListNode(Of RangeKey(Of TValue), Range(Of TValue)) = If(NewAddedRangeNode.PreviousNode IsNot Nothing, NewAddedRangeNode.PreviousNode, Nothing)
                Dim RightNode As SkipListNode(Of RangeKey(Of TValue), Range(Of TValue)) = If(NewAddedRangeNode.NextNode IsNot Nothing, NewAddedRangeNode.NextNode, Nothing)

                ' See if range is adjacent to the left
                If LeftNode IsNot Nothing AndAlso ClonedRange.TryMergeIntoSelf(LeftNode.Value) Then

                    'We already merged the range, and this range is gone from this set.
                    'So, we just delete it. But we must first reset frozen state AND clear references
                    'so that the ambiguity from it being haphazardly left partially open isn't reinforced.
                    LeftNode.Value.IsFrozen = False
                    _Ranges.Remove(LeftNode)

                End If

                ' See if range is adjacent to the right
                If RightNode IsNot Nothing AndAlso ClonedRange.TryMergeIntoSelf(RightNode.Value) Then

                    'We already merged the range, and this range is gone from this set.
                    'So, we just delete it. But we must first reset frozen state AND clear references
                    'so that the ambiguity from it being haphazardly left partially open isn't reinforced.
                    RightNode.Value.IsFrozen = False
                    _Ranges.Remove(RightNode)

                End If

            End If

            'Closed to encourage preventing concurrent disposal or intervening performance (attempted or otherwise)
            'of the range in the list. To remove the range, user of ranges class must extract it with
            'the enumerator and check its IsFrozen state. If it isn't, then the user may close it or sometimes
            'other things... but definitely can't consider it removed from the set.
            ClonedRange.IsFrozen = True

        End Sub

        ''' <summary>
        ''' Adds the specified ranges to this range set.
        ''' </summary>
        ''' <param name="Ranges">An enumerable containing ranges to add to this set.</param>
        Public Sub AddToSelf(ByVal Ranges As IEnumerable(Of Range(Of TValue)))
            ' Ranges are added one at a time with the same merging rules. An empty enumerable
            ' leaves the set unchanged.
            For Each Range As Range(Of TValue) In Ranges
                AddToSelf(Range)
            Next
        End Sub

        ''' <summary>
        ''' Subtracts the specified range from this range set.
        ''' </summary>
        ''' <param name="Range">The range to subtract from this set.</param>
        Public Sub SubtractFromSelf(ByVal Range As Range(Of TValue))

            ' So this finds all the intersecting ranges, but we have a problem.
            ' Say two remain on the right and left, and one intersecting is
            ' in between these. That is probably impossible because we're adding
            ' ranges by merging and never allowing a range to be added between
            ' or overlapping two other ranges. Thus, no three ranges should
            ' ever be able to be partially in this range... only the right-most,
            ' left-most, or both that are partially in are actually intersecting.
            ' The middle ones are always fully covered by this range.
            ' We can just assume any between the leftmost and right are to be
            ' removed (if treating it like the equal, we remove it already,
            ' same if inside), so we need to find the left and right and
            ' test those versus the range. Only they can be partially covered.

            ' Actually, can't rely on the system because the user could theoretically
            ' construct a malformed set. Just iterate and delete those fully within
            Dim IntersectingRanges As List(Of SkipListNode(Of RangeKey(Of TValue), Range(Of TValue))) = FindIntersectingRanges(Range).ToList
            ' A range that misses the set finds no nodes and changes nothing. Each found node is
            ' either equal, strictly contains Range, partly overlaps it, or is fully covered by
            ' it.
            For Each RangeNode As SkipListNode(Of RangeKey(Of TValue), Range(Of TValue)) In IntersectingRanges

                If Range.Equals(RangeNode.Value) Then

                    'We need to completely remove the range.
                    RangeNode.Value.IsFrozen = False
                    _Ranges.Remove(RangeNode)

                ElseIf Not RangeNode.Value.IsInside(Range, True) Then

                    ' This range won't naturally be subtracted into two separate ranges, so we need
                    ' to look at what parts are left. If the range contained completely inside this
                    ' range, then we'll need to remove it (as above) and split it into its things that
                    ' are remaining from subtraction, namely the value to the left and the right of
                    ' the range we're subtracting. It's as if we subtract the range from the left (no change)
                    ' and subtract this range from the value to the right (no change), and then add those
                    ' changed values to the list.
                    ' If they intersect with one of the things we're subtracting them from,
                    ' then we need a change that subtracts that from the range. If that results
                    ' in a partial left side, then great, we just subtract from the end of the
                    ' range to just before the intersection. If it results in a partial right side
                    ' then it can subtract from the start of that side to just after the intersection.

                    If Range.IsInside(RangeNode.Value, False) Then

                        ' This range is being trivially split into two ranges. Remove the existing one,
                        ' but leave the ranges we're going to create to just last till garbage collection.
                        RangeNode.Value.IsFrozen = False
                        _Ranges.Remove(RangeNode)

                        ' The removed node still holds its value, so it can be split after
                        ' removal. Example: stored 0..10 minus 3..5 leaves 0..2 and 6..10. Both
                        ' pieces lie inside the removed range, so they cannot intersect other
                        ' stored ranges.
                        Dim AddRanges = RangeNode.Value.SplitToNew(Range)
                        ' Frozen before insertion, like every range AddToSelf stores.
                        AddRanges(0).IsFrozen = True
                        AddRanges(1).IsFrozen = True
                        _Ranges.Add(New RangeKey(Of TValue)(AddRanges(0)), AddRanges(0))
                        _Ranges.Add(New RangeKey(Of TValue)(AddRanges(1)), AddRanges(1))

                    Else

                        ' This range is being partially intersected, so we just need to modify the range
                        ' by subtracting this intersection from it. The range object will take care of
                        ' giving us back results that reflect the nicely shrunken range.
                        RangeNode.Value.IsFrozen = False
                        ' Unfrozen only around the trim, because trimming goes through setters
                        ' that throw while frozen. Example: stored 0..10 minus 8..20 leaves 0..7.
                        RangeNode.Value.SubtractFromSelf(Range)
                        RangeNode.Value.IsFrozen = True

                    End If

                Else

                    'This range is completely inside of the other range, so it has no representation.
                    RangeNode.Value.IsFrozen = False
                    _Ranges.Remove(RangeNode)

                End If

            Next

        End Sub

        ''' <summary>
        ''' Subtracts the specified ranges from this range set.
        ''' </summary>
        ''' <param name="Ranges">An enumerable containing ranges to subtract from this set.</param>
        Public Sub SubtractFromSelf(ByVal Ranges As IEnumerable(Of Range(Of TValue)))
            ' Ranges are subtracted one at a time; those that miss the set change nothing.
            For Each Range As Range(Of TValue) In Ranges
                SubtractFromSelf(Range)
            Next
        End Sub

        ''' <summary>
        ''' Returns a new range set by intersecting this range set with the specified range.
        ''' </summary>
        ''' <param name="Range">The range used to intersect this set.</param>
        ''' <returns>A new range set that represents the intersection of this set and the specified range set.</returns>
        Public Function Intersect(ByVal Range As Range(Of TValue)) As Ranges(Of TValue)

            ' Builds a new set and leaves this one unchanged. Stored ranges fully inside Range are
            ' copied whole; the others are clipped. Example: {0..4, 8..12} intersected with 3..10
            ' gives {3..4, 8..10}. No overlap yields an empty set.
            Dim NewRanges As New Ranges(Of TValue)
            Dim IntersectingRanges As List(Of SkipListNode(Of RangeKey(Of TValue), Range(Of TValue))) = FindIntersectingRanges(Range).ToList
            For Each RangeNode As SkipListNode(Of RangeKey(Of TValue), Range(Of TValue)) In IntersectingRanges

                If RangeNode.Value.IsInside(Range, True) Then

                    'The range is completely inside the other, so that's our intersection of this range at least.
                    NewRanges.AddToSelf(RangeNode.Value)

                Else

                    'Has at least one end intersecting, but maybe both
                    NewRanges.AddToSelf(RangeNode.Value.IntersectToNew(Range))

                End If

            Next

            Return NewRanges
        End Function

        ''' <summary>
        ''' Returns a new range set by joining this range set with the specified range set.
        ''' </summary>
        ''' <param name="Ranges">The range set to union with this set.</param>
        ''' <returns>A new range set that represents the union of this set and the specified range set.</returns>
        Public Function Union(ByVal Ranges As Ranges(Of TValue)) As Ranges(Of TValue)
            ' Neither input is modified; a copy of this set is extended with every range of the
            ' other.
            Dim NewRanges As New Ranges(Of TValue)(Me)
            NewRanges.AddToSelf(Ranges)
            Return NewRanges
        End Function

        ''' <summary>
        ''' Returns a new range set by subtracting the specified range set from this range set.
        ''' </summary>
        ''' <param name="Ranges">The range set to subtract from this set.</param>
        ''' <returns>A new range set that represents the difference between this set and the specified range set.</returns>
        Public Function Complement(ByVal Ranges As Ranges(Of TValue)) As Ranges(Of TValue)
            ' This set minus the given set, leaving both unchanged. Example: {0..9} minus {5..14}
            ' gives {0..4}.
            Dim NewRanges As New Ranges(Of TValue)(Me)
            NewRanges.SubtractFromSelf(Ranges)
            Return NewRanges
        End Function

        ''' <summary>
        ''' Returns a new range set on everything that is not intersected between this range set and the specified range set.
        ''' </summary>
        ''' <param name="Ranges">The range set to compare with.</param>
        ''' <returns>A new range set that defines everything not intersected between this range set and the specified range set.</returns>
        Public Function SymmetricDifference(ByVal Ranges As Ranges(Of TValue)) As Ranges(Of TValue)

            ' Computes (this minus other) plus (other minus this). Example: {0..9} and {5..14}
            ' give {0..4, 10..14}. Both differences are fresh sets, so adding into Complement1
            ' touches neither input.
            Dim Complement1 As Ranges(Of TValue) = Complement(Ranges)
            Dim Complement2 As Ranges(Of TValue) = Ranges.Complement(Me)

            Complement1.AddToSelf(Complement2)
            Return Complement1

        End Function

        ''' <inheritdoc/>
        Public Function GetEnumerator() As IEnumerator(Of Range(Of TValue)) Implements IEnumerable(Of Range(Of TValue)).GetEnumerator
            ' Yields the stored instances themselves, not copies. Ranges placed by AddToSelf or
            ' SubtractFromSelf are frozen, so setters guarded by IsFrozen throw if a caller edits
            ' them.
            Return New RangesEnumerator(Of TValue)(_Ranges.GetEnumerator)
        End Function

        ''' <inheritdoc/>
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New RangesEnumerator(Of TValue)(_Ranges.GetEnumerator)
        End Function

        ''' <inheritdoc/>
        Public Sub DisposeManaged() Implements IDisposableSafe.DisposeManaged
            ' The set is empty afterwards.
            _Ranges.Clear()
        End Sub

        ''' <inheritdoc/>
        Public Sub DisposeNative() Implements IDisposableSafe.DisposeNative
            'Nothing native or unmanaged to dispose.
        End Sub

        ''' <inheritdoc/>
        Public Sub Dispose() Implements IDisposable.Dispose
            _DisposableSafe.Dispose()
        End Sub

        Public Overrides Function ToString() As String
            Dim Builder As New Text.StringBuilder
            ' Prints only the first 25 ranges, each as First-Last, and "..." marks any beyond
            ' that. Example: {0-4,10-14}; an empty set prints {}.
            For Each SkipListNode In _Ranges.Take(25)
                Builder.AppendFormat("{0}-{1},", SkipListNode.Value.First, SkipListNode.Value.Last)
            Next
            ' Drops the trailing comma; skipped when nothing was appended.
            If Builder.Length > 0 Then Builder.Remove(Builder.Length - 1, 1)
            If _Ranges.Count > 25 Then Builder.Append("...")
            ' Doubled braces are literal braces in the interpolated string.
            Return $"{{{Builder.ToString}}}"
        End Function

    End Class

End Namespace
