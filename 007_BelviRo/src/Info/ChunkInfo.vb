' Describes one piece of a chunked read: which chunk, where inside that chunk and how many bytes,
' plus where the piece falls in the request and in the whole data. ChunkedInfo.GetChunks builds
' these, passing the position within the requested range as RequestOffset and the absolute offset
' as DataOffset.
Namespace Info
<Serializable, DebuggerDisplay("{ToString()}")>
Public Class ChunkInfo
    Dim ChunkNumberValue As ULong
    Dim ChunkOffsetValue As ULong
    Dim ChunkLengthValue As ULong
    Dim RequestOffsetValue As ULong
    Dim DataOffsetValue As ULong
    Public ReadOnly Property ChunkNumber As ULong
        Get
            Return ChunkNumberValue
        End Get
    End Property
    Public ReadOnly Property ChunkOffset As ULong
        Get
            Return ChunkOffsetValue
        End Get
    End Property
    Public ReadOnly Property ChunkLength As ULong
        Get
            Return ChunkLengthValue
        End Get
    End Property
    Public ReadOnly Property RequestOffset As ULong
        Get
            Return RequestOffsetValue
        End Get
    End Property
    Public ReadOnly Property DataOffset As ULong
        Get
            Return DataOffsetValue
        End Get
    End Property
    Public Sub New(ChunkNumber As ULong, ChunkOffset As ULong, ChunkLength As ULong, RequestOffset As ULong, DataOffset As ULong)
        Me.ChunkNumberValue = ChunkNumber
        Me.ChunkOffsetValue = ChunkOffset
        Me.ChunkLengthValue = ChunkLength
        Me.RequestOffsetValue = RequestOffset
        Me.DataOffsetValue = DataOffset
    End Sub
    ''' <summary>
    ''' Equality covers only chunk number, offset within the chunk and length. RequestOffset and
    ''' DataOffset are ignored, so pieces from different requests that cover the same chunk bytes
    ''' compare equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        Dim Other As ChunkInfo = TryCast(obj, ChunkInfo)
        Return Other IsNot Nothing _
            AndAlso ChunkNumber = Other.ChunkNumber _
            AndAlso ChunkOffset = Other.ChunkOffset _
            AndAlso ChunkLength = Other.ChunkLength
    End Function
    ''' <summary>
    ''' Hashes the same three fields that Equals compares, so equal instances also hash equal.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return ChunkNumber.GetHashCode Xor ChunkOffset.GetHashCode Xor ChunkLength.GetHashCode
    End Function
    Public Overrides Function ToString() As String
        Return $"ChunkNumber: {ChunkNumber:#,0} ChunkOffset: {ChunkOffset:#,0}, ChunkLength: {ChunkLength:#,0}"
    End Function
End Class
End Namespace
