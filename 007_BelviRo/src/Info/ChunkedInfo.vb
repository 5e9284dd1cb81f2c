' Splits a byte range into per-chunk pieces for data stored in fixed-size chunks, optionally
' bounded by a known total Size. The Long overloads check signs and then hand off to the ULong
' iterator. That iterator walks the range one chunk at a time and yields ChunkInfo objects.
Namespace Info
Public Class ChunkedInfo
    Dim SizeValue As ULong?
    Dim ChunkSizeValue As ULong
    Public ReadOnly Property Size As ULong?
        Get
            Return SizeValue
        End Get
    End Property
    Public ReadOnly Property ChunkCount As ULong?
        Get
            If Not SizeValue.HasValue Then Return Nothing
            If SizeValue.Value = 0UL Then Return 0UL
            ' Ceiling division that avoids overflow: Size 10 and ChunkSize 4 give (9 \ 4) + 1 = 3
            ' chunks.
            Return ((SizeValue.Value - 1) \ ChunkSizeValue) + 1
        End Get
    End Property
    Public ReadOnly Property ChunkSize As ULong
        Get
            Return ChunkSizeValue
        End Get
    End Property
    Public Sub New(ChunkSize As ULong)
        ChunkSizeValue = ChunkSize
    End Sub
    Public Sub New(ChunkSize As Long)
        If ChunkSize <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(ChunkSize), "ChunkSize must be > 0.")
        End If
        ChunkSizeValue = CULng(ChunkSize)
    End Sub
    Public Sub New(ChunkSize As ULong, Size As ULong)
        SizeValue = Size
        ChunkSizeValue = ChunkSize
    End Sub
    ''' <summary>
    ''' Unlike the ULong overload, this one rejects a zero Size.
    ''' </summary>
    Public Sub New(ChunkSize As Long, Size As Long)
        If Size <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(Size), "Size must be > 0.")
        If ChunkSize <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(ChunkSize), "ChunkSize must be > 0.")
        SizeValue = CULng(Size)
        ChunkSizeValue = CULng(ChunkSize)
    End Sub
    Public Function GetChunks(Range As Numbers.Ranges.Range(Of Long)) As IEnumerable(Of ChunkInfo)
        Return GetChunks(Range.Offset, Range.Length)
    End Function
    Public Function GetChunks(Range As Numbers.Ranges.Range(Of ULong)) As IEnumerable(Of ChunkInfo)
        Return GetChunks(Range.Offset, Range.Length)
    End Function
    ''' <summary>
    ''' Because this is an iterator, its argument checks run only when enumeration starts, not at
    ''' the call.
    ''' </summary>
    Public Iterator Function GetChunks(Offset As Long, Length As Long) As IEnumerable(Of ChunkInfo)
        If Offset < 0 Then Throw New ArgumentOutOfRangeException(NameOf(Offset), "Offset must be >= 0.")
        If Length < 0 Then Throw New ArgumentOutOfRangeException(NameOf(Length), "Length must be >= 0.")
        For Each Item As ChunkInfo In GetChunks(CULng(Offset), CULng(Length))
            Yield Item
        Next
    End Function
    Public Iterator Function GetChunks(Offset As ULong, Length As ULong) As IEnumerable(Of ChunkInfo)
        Dim ChunkLength As ULong
        Dim DataOffset As ULong = 0
        ' A zero Length yields nothing and skips the bounds check.
        Do While Length > 0
            ' Offset + Length stays the same on every pass, so an out-of-range request fails
            ' before any piece is yielded.
            If SizeValue.HasValue AndAlso Offset + Length > SizeValue.Value Then _
                Throw New ArgumentOutOfRangeException(NameOf(Offset), "Requested range is past the end of the chunked data.")
            Dim ChunkNumber As ULong = Offset \ ChunkSizeValue
            Dim ChunkOffset As ULong = Offset Mod ChunkSizeValue
            ' Each piece ends at the chunk boundary or at the request end, whichever comes first.
            ' With ChunkSize 4, Offset 6 and Length 7, this yields chunk 1 at offset 2 with length
            ' 2, then chunk 2 with length 4, then chunk 3 with length 1.
            ChunkLength = If(Length > ChunkSizeValue - ChunkOffset, ChunkSizeValue - ChunkOffset, Length)
            Yield New ChunkInfo(ChunkNumber, ChunkOffset, ChunkLength, DataOffset, Offset)
            Offset += ChunkLength
            Length -= ChunkLength
            DataOffset += ChunkLength
        Loop
    End Function
End Class
End Namespace
