Imports BelviRo.Numbers.Ranges

Namespace Numbers.Ranges

    ''' <summary>
    ''' A single closed interval of Long values, stored as Offset (the first value) and Length (how
    ''' many values). Offset + Length is kept at or below Long.MaxValue. The constructor and the
    ''' First/Last setters reject Last &lt; First, so a range built through them holds at least one
    ''' value.
    ''' </summary>
    <Serializable, DebuggerDisplay("{ToString()}")>
    Public Class RangeLong
        Inherits Range(Of Long)

        ''' <summary>
        ''' A frozen range throws only when the value actually changes, so assigning its current
        ''' offset again is allowed.
        ''' </summary>
        Public Overrides Property Offset As Long
            Get
                Return OffsetValue
            End Get
            Set(Value As Long)
                If Value <> OffsetValue AndAlso IsFrozen Then
                    Throw New InvalidOperationException("Cannot change range offset. Range is frozen.")
                End If

                'Is the range too large to be capable of this offset?
                Dim LargestLength As Long = If(Value > 0, Long.MaxValue - Value, Long.MaxValue)
                ' Offset + Length must not exceed Long.MaxValue. For an offset of zero or below,
                ' Long.MaxValue - Value would itself overflow, so the bound is clamped to
                ' Long.MaxValue. Example: offset 100 allows a length up to Long.MaxValue - 100.
                If Length > LargestLength Then
                    Throw New ArithmeticException("Cannot adjust offset of range. Length of range is too large and would overflow.")
                End If

                OffsetValue = Value
            End Set
        End Property

        Public Overrides Property Length As Long
            Get
                Return LengthValue
            End Get
            Set(Value As Long)

                If Value <> LengthValue AndAlso IsFrozen Then
                    Throw New InvalidOperationException("Cannot change range length. Range is frozen.")
                End If

                'Is the range too large to be capable of this length?
                Dim LargestOffset As Long = Long.MaxValue - Value
                ' The same bound checked from the other side: Offset plus the new Length must stay
                ' at or below Long.MaxValue.
                If Offset > LargestOffset Then
                    Throw New ArithmeticException("Cannot adjust length of range. Offset of range is too large and would overflow.")
                End If

                LengthValue = Value
            End Set
        End Property

        ''' <summary>
        ''' Offset and Length change together so Last stays put; setting Offset alone would shift
        ''' the whole range. Example: 5..14 with First = 8 becomes Offset 8, Length 7, still ending
        ''' at 14.
        ''' </summary>
        Public Overrides Property First As Long
            Get
                Return Offset
            End Get
            Set(Value As Long)
                If Value <> OffsetValue AndAlso IsFrozen Then
                    Throw New InvalidOperationException("Cannot change range first value. Range is frozen.")
                End If
                If Last < Value Then
                    Throw New ArithmeticException("First value of Range cannot be greater than Last.")
                End If

                SetOffsetLength(Value, Last - Value + 1)
            End Set
        End Property

        Public Overrides Property Last As Long
            Get
                ' Example: Offset 10, Length 5 gives Last 14. Since Offset + Length stays at or
                ' below Long.MaxValue, Last is at most Long.MaxValue - 1.
                Return Offset + (Length - 1)
            End Get
            Set(Value As Long)
                If Value < First Then
                    Throw New ArithmeticException("Last value of Range cannot be less than First.")
                End If

                ' Only Length changes, so First stays fixed. Example: First 5 with Last = 9 gives
                ' Length 5.
                Length = Value - First + 1
            End Set
        End Property

        ''' <summary>
        ''' Does one combined overflow check and then writes both fields directly. This avoids the
        ''' in-between state where the Offset setter would test the new offset against the old
        ''' length.
        ''' </summary>
        Friend Sub SetOffsetLength(ByVal NewOffset As Long, ByVal NewLength As Long)

            'Is the range too large to be capable of this length?
            Dim LargestOffset As Long = Long.MaxValue - NewLength
            If NewOffset > LargestOffset Then
                Throw New ArithmeticException("Cannot adjust Offset / Length of range. Range is too large and would overflow.")
            End If

            OffsetValue = NewOffset
            LengthValue = NewLength
        End Sub

        Public Shared ReadOnly Property Maximum As RangeLong
            Get
                Return New RangeLong(0, Long.MaxValue - 1)
            End Get
        End Property

        ''' <summary>
        ''' Offset is assigned while Length is still zero, so only the Length setter enforces the
        ''' overflow bound. Example: 3..7 gives Offset 3, Length 5; 4..4 gives Length 1.
        ''' </summary>
        Public Sub New(ByVal First As Long, ByVal Last As Long)
            If Last < First Then
                Throw New ArithmeticException("Last value of Range cannot be less than First.")
            End If

            Offset = First
            Length = Last - First + 1
        End Sub

        ''' <summary>
        ''' Ranges are closed. 0..5 and 5..9 intersect at 5, while 0..4 and 5..9 only touch.
        ''' </summary>
        Public Overrides Function IsIntersecting(ByVal OtherRange As Range(Of Long)) As Boolean
            Return First <= OtherRange.Last AndAlso Last >= OtherRange.First
        End Function

        ''' <summary>
        ''' With shared endpoints allowed, 0..8 is inside 0..10. Without them, both ends must be
        ''' strictly inside, as with 2..8.
        ''' </summary>
        Public Overrides Function IsInside(ByVal OtherRange As Range(Of Long), ByVal AllowSharingEndpoints As Boolean) As Boolean
            If Not AllowSharingEndpoints Then
                Return First > OtherRange.First AndAlso Last < OtherRange.Last
            Else
                Return First >= OtherRange.First AndAlso Last <= OtherRange.Last
            End If
        End Function

        ''' <summary>
        ''' Requires overlap so the union stays one contiguous range. First is widened before Last,
        ''' and the First setter keeps Last fixed. Example: 5..10 plus 3..7 gives 3..10.
        ''' </summary>
        Friend Overrides Sub AddToSelf(ByVal OtherRange As Range(Of Long))
            If Not IsIntersecting(OtherRange) Then
                Throw New ArgumentOutOfRangeException("OtherRange", "Cannot add the other range to this range. It doesn't intersect.")
            End If

            First = Math.Min(First, OtherRange.First)
            Last = Math.Max(Last, OtherRange.Last)
        End Sub

        Friend Overrides Sub SubtractFromSelf(ByVal OtherRange As Range(Of Long))
            ' It seems weird to subtract a disjoint range. But, it may happen
            ' in the case of a range list difference if it doesn't check if it's
            ' streamlined to avoid it.

            ' Subtracting a range not intersecting is actually the same as subtracting
            ' an empty set from the other range... so the same as subtracting nothing.
            ' We haven't designed empty ranges in this class system... though we could.
            ' Though we don't know if the difference should allow empty ranges. Maybe
            ' make it an option if it can. In which case, we're done here. But until
            ' then, throw an exception.
            If Not IsIntersecting(OtherRange) Then
                Throw New ArgumentOutOfRangeException("OtherRange", "Cannot subtract the other range from this range. It doesn't intersect.")
            End If

            ' Subtracting non-intersecting portions doesn't change the range, so we know that
            ' this range must intersect some degree of the other range. If it's just equal to it,
            ' we just want to throw an exception because you can't subtract and have nothing left
            ' and ranges don't allow zero length. Again, maybe a future redesign will need this
            ' if it adds null Range support.
            If EqualsGeneric(OtherRange) Then
                Throw New ArgumentOutOfRangeException("OtherRange", "Cannot subtract the other range from this range. The other range is equivalent to this range.")
            End If

            ' Subtracting a range larger than this range would also throw, because
            ' an empty range is not allowed at this time. Maybe it would be if we could make a
            ' static null range? Unfortunately, for that to work, it would require the length
            ' property type ULong to be able to contain a number larger than itself even when...
            ' which would have to mean it is a BigInteger... So, maybe a special native type
            ' with high length would have to be defined, that has no offset and represents
            ' a range starting at 0 and having the highest value possible in the same type as its length.
            ' Hmmmmm.... but then, Offset.Add(Length) would equal Length, and you would need a special
            ' behavior or the addition to give 0... But, then some unsigned types aren't huge enough
            ' to hold their length type as a higher value than themselves, because they are already the highest possible value.
            ' And no extended type exists for any of them, unless using numeric types larger than 8 bytes,
            ' which can be done today for most of them to some degree. The problem is only with the largest two.

            ' So can't subtract enclosing ranges either. Maybe we should not throw if null range is allowed though.
            If IsInside(OtherRange, True) Then
                Throw New ArgumentOutOfRangeException("OtherRange", "Cannot subtract the other range from this range. This range is completely inside the other range.")
            End If

            ' Subtracting intersection from this range and nothing remains... so again, need empty range allowable
            ' to make this work.
            If OtherRange.IsInside(Me, False) Then
                Throw New ArgumentOutOfRangeException("OtherRange", "Cannot subtract the other range from this range. This other range is completely inside of this range.")
            End If

            ' But, we can subtract intersecting ranges that only partially overlap.
            If First < OtherRange.First Then
                ' OtherRange covers the upper end. Its First is above First here, so subtracting 1
                ' stays in range. Example: 0..10 minus 3..15 leaves 0..2.
                Last = OtherRange.First - 1
            Else
                ' OtherRange covers the lower end, possibly sharing First. Its Last is below Last
                ' here, so adding 1 stays in range. Example: 0..10 minus 0..4 leaves 5..10.
                First = OtherRange.Last + 1
            End If
        End Sub

        ''' <summary>
        ''' Strict containment guarantees both pieces are non-empty. Example: 0..10 split by 3..5
        ''' gives 0..2 and 6..10 as new unfrozen instances; this range is unchanged.
        ''' </summary>
        Friend Overrides Function SplitToNew(ByVal OtherRange As Range(Of Long)) As Range(Of Long)()
            ' Figure out what we're splitting into.
            ' It will start with this range's existing first value, and end at the value right before
            ' the other range's first value. A new range will be made from this range's existing last value
            ' to the value right after the other range's last value, leaving a gap equivalent to the other range.
            ' For simplicity, we're only going to allow complete splits.

            If Not OtherRange.IsInside(Me, False) Then
                Throw New ArgumentOutOfRangeException("OtherRange", "Cannot split range by the other range. This other range is not completely inside of this range.")
            End If

            ' Also splitting can't work when they're equivalent, because it won't leave two ranges with values available.
            If OtherRange.Equals(Me) Then
                Throw New ArgumentOutOfRangeException("OtherRange", "Cannot split range by the other range. This other range is equivalent to this range.")
            End If

            ' We're fine to split. Do it.
            Dim r1 As New RangeLong(First, OtherRange.First - 1)
            Dim r2 As New RangeLong(OtherRange.Last + 1, Last)

            Dim ar As Range(Of Long)() = {r1, r2}
            Return ar
        End Function

        ''' <summary>
        ''' Example: 0..10 with 5..20 gives a new 5..10. Neither input changes.
        ''' </summary>
        Friend Overrides Function IntersectToNew(ByVal OtherRange As Range(Of Long)) As Range(Of Long)
            If Not IsIntersecting(OtherRange) Then
                Throw New ArgumentOutOfRangeException("OtherRange", "Cannot get intersection of the other range with this range. They doesn't intersect.")
            End If

            Return New RangeLong(Math.Max(First, OtherRange.First), Math.Min(Last, OtherRange.Last))
        End Function

        ''' <summary>
        ''' Extends this range in place when OtherRange starts right after it or ends right before
        ''' it. Example: 0..4 with 5..9 becomes 0..9. Overlapping or distant ranges return False and
        ''' change nothing. The MaxValue and MinValue guards stop Last + 1 and First - 1 from
        ''' overflowing.
        ''' </summary>
        Friend Overrides Function TryMergeIntoSelf(ByVal OtherRange As Range(Of Long)) As Boolean
            If Last < Long.MaxValue AndAlso Last + 1 = OtherRange.First Then
                Last = OtherRange.Last
                Return True
            ElseIf First > Long.MinValue AndAlso First - 1 = OtherRange.Last Then
                First = OtherRange.First
                Return True
            End If
            Return False
        End Function

        Public Overrides Function Contains(ByVal value As Long) As Boolean
            Return First <= value AndAlso Last >= value
        End Function

        ''' <summary>
        ''' Any Range(Of Long) with the same ends compares equal; frozen state is ignored.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim r As Range(Of Long) = TryCast(obj, Range(Of Long))
            If r Is Nothing Then
                Return False
            Else
                Return EqualsGeneric(r)
            End If
        End Function

        ''' <summary>
        ''' Built from the same two values EqualsGeneric compares, so equal ranges hash alike.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return First.GetHashCode() Xor Last.GetHashCode()
        End Function

        Public Overrides Function EqualsGeneric(ByVal other As Range(Of Long)) As Boolean
            Return First = other.First AndAlso Last = other.Last
        End Function

        Public Overrides Function ToString() As String
            Return $"Range: {First} to {Last} (Length: {Length})"
        End Function

        ''' <summary>
        ''' The copy starts unfrozen, so a frozen range stored in a set can be cloned and edited;
        ''' Ranges relies on this to own its instances.
        ''' </summary>
        Public Overrides Function Clone() As Object
            Dim Ret As Range(Of Long) = DirectCast(MemberwiseClone(), Range(Of Long))
            Ret.IsFrozen = False
            Return Ret
        End Function

        ''' <summary>
        ''' Values are produced lazily; a full pass takes Length steps.
        ''' </summary>
        Public Overrides Iterator Function IEnumerable_GetEnumerator() As IEnumerator(Of Long)
            For i As Long = First To Last
                Yield i
            Next
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return IEnumerable_GetEnumerator()
        End Function

    End Class

End Namespace
