Imports BelviRo.Info
Imports BelviRo.Numbers.Ranges

Public Class RangeTests

    Private Shared Function Text(Of T As IComparable(Of T))(R As Ranges(Of T)) As String
        ' Prints each range as First-Last in enumeration order, joined by commas, for example
        ' "0-6,10-20".
        Return String.Join(",", R.Select(Function(x) $"{x.First}-{x.Last}"))
    End Function

    <Fact>
    Public Sub RangeSetsAddSubtractMergeIntersect()
        Dim R As New Ranges(Of Long)
        R.AddToSelf(New RangeLong(0, 4))
        R.AddToSelf(New RangeLong(10, 14))
        R.AddToSelf(New RangeLong(5, 6))      ' adjacent: merges into 0-6
        R.AddToSelf(New RangeLong(12, 20))    ' overlapping: merges into 10-20
        Assert.Equal("0-6,10-20", Text(R))
        ' Subtracting 3-11 cuts 0-6 down to 0-2 and 10-20 down to 12-20.
        R.SubtractFromSelf(New RangeLong(3, 11))
        Assert.Equal("0-2,12-20", Text(R))
        R.SubtractFromSelf(New RangeLong(15, 16)) ' splits 12-20
        Assert.Equal("0-2,12-14,17-20", Text(R))
        ' Intersecting with 2-13 keeps 2-2 from 0-2 and 12-13 from 12-14; 17-20 lies outside it.
        Assert.Equal("2-2,12-13", Text(R.Intersect(New RangeLong(2, 13))))
        Dim Other As New Ranges(Of Long)(New RangeLong(0, 30))
        ' The complement is the part of Other's 0-30 that R lacks: the gaps 3-11 and 15-16, plus
        ' 21-30 past R's end.
        Assert.Equal("3-11,15-16,21-30", Text(Other.Complement(R)))
        Assert.Equal("0-30", Text(R.Union(Other)))
    End Sub

    <Fact>
    Public Sub UnmergedAdjacentRangesStaySeparate()
        ' With MergeAdjacent off, 0-4 and 5-9 touch without overlapping, so they stay two ranges.
        Dim R As New Ranges(Of ULong) With {.MergeAdjacent = False}
        R.AddToSelf(New RangeULong(0, 4))
        R.AddToSelf(New RangeULong(5, 9))
        Assert.Equal(2, R.Count)
    End Sub

    <Fact>
    Public Sub SingleRangesRules()
        Dim A As New RangeULong(5, 14)
        ' Both ends are inclusive, so 5 to 14 holds 10 values.
        Assert.Equal(10UL, A.Length)
        ' Sharing only the value 14 counts as intersecting, while a range starting at 15 does not.
        Assert.True(A.IsIntersecting(New RangeULong(14, 20)))
        Assert.False(A.IsIntersecting(New RangeULong(15, 20)))
        Assert.True(New RangeULong(6, 13).IsInside(A, False))
        Assert.Equal({3L, 4L, 5L}, New RangeLong(3, 5).ToArray)
        Assert.Equal(New RangeLong(1, 2), New RangeLong(1, 2))
        ' A range whose First exceeds Last is refused, and so is one that ends at Long.MaxValue;
        ' Maximum therefore stops at MaxValue - 1.
        Assert.Throws(Of ArithmeticException)(Function() New RangeLong(5, 4))
        Assert.Throws(Of ArithmeticException)(Function() New RangeLong(Long.MaxValue - 1, Long.MaxValue))
        Dim Max As RangeLong = RangeLong.Maximum
        Assert.Equal(Long.MaxValue - 1, Max.Last)
        Assert.Equal(ULong.MaxValue - 1UL, RangeULong.Maximum.Last)
    End Sub

    <Fact>
    Public Sub RangesInASetAreFrozen()
        Dim R As New Ranges(Of Long)(New RangeLong(0, 9))
        Dim Stored = R.First
        ' A range taken from the set refuses changes to either end; a clone of it can be changed
        ' and leaves the set as it was.
        Assert.Throws(Of InvalidOperationException)(Sub() Stored.Last = 20)
        Assert.Throws(Of InvalidOperationException)(Sub() Stored.First = 5)
        Dim Copy = DirectCast(Stored.Clone, RangeLong)
        Copy.First = 5
        Assert.Equal("0-9", Text(R))
    End Sub

    <Fact>
    Public Sub ChunkedInfoSplitsAtChunkEnds()
        ' Chunks of 4 bytes over 20 bytes give 5 chunks, and a total of 0 gives none.
        Dim C As New ChunkedInfo(4L, 20L)
        Assert.Equal(5UL, C.ChunkCount)
        Assert.Equal(0UL, New ChunkedInfo(4UL, 0UL).ChunkCount)
        ' Bytes 6-14 split as offsets 2-3 of chunk 1 (bytes 4-7), all of chunk 2 (8-11) and
        ' offsets 0-2 of chunk 3 (12-15); RequestOffset counts from the request's start, giving 0,
        ' 2 and 6.
        Dim Chunks = C.GetChunks(New RangeLong(6, 14)).ToArray
        Assert.Equal({"1:2+2@0", "2:0+4@2", "3:0+3@6"}, Chunks.Select(Function(x) $"{x.ChunkNumber}:{x.ChunkOffset}+{x.ChunkLength}@{x.RequestOffset}"))
        ' DataOffset is the absolute position, 6 for the first piece.
        Assert.Equal(6UL, Chunks(0).DataOffset)
        ' ToArray enumerates the result, so the ArgumentOutOfRangeException surfaces whether the
        ' checks run when the call is made or when the chunks are enumerated.
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() C.GetChunks(18L, 4L).ToArray())
        Assert.Throws(Of ArgumentOutOfRangeException)(Sub() C.GetChunks(-1L, 4L).ToArray())
    End Sub

End Class
