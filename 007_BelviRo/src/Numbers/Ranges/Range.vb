Namespace Numbers.Ranges

    ''' <summary>
    ''' A closed interval of values, stored as Offset (the first value) and Length (how many values).
    ''' A frozen range (one held by a <see cref="Ranges(Of TValue)"/>) refuses changes to its bounds.
    ''' </summary>
    <Serializable>
    Public MustInherit Class Range(Of TValue As IComparable(Of TValue))
        Implements IEnumerable(Of TValue), ICloneable

        Protected OffsetValue As TValue
        Protected LengthValue As TValue

        ''' <summary>True while a range set owns this range; its setters then throw on a change.</summary>
        Public Property IsFrozen As Boolean
            Get
                Return _IsFrozen
            End Get
            Friend Set(Value As Boolean)
                _IsFrozen = Value
            End Set
        End Property
        Private _IsFrozen As Boolean

        Public MustOverride Property Offset As TValue
        Public MustOverride Property Length As TValue
        Public MustOverride Property First As TValue
        Public MustOverride Property Last As TValue

        Public MustOverride Function IsIntersecting(OtherRange As Range(Of TValue)) As Boolean
        Public MustOverride Function IsInside(OtherRange As Range(Of TValue), AllowSharingEndpoints As Boolean) As Boolean
        Public MustOverride Function Contains(Value As TValue) As Boolean
        Public MustOverride Function EqualsGeneric(Other As Range(Of TValue)) As Boolean
        Public MustOverride Function Clone() As Object Implements ICloneable.Clone

        Friend MustOverride Sub AddToSelf(OtherRange As Range(Of TValue))
        Friend MustOverride Sub SubtractFromSelf(OtherRange As Range(Of TValue))
        Friend MustOverride Function SplitToNew(OtherRange As Range(Of TValue)) As Range(Of TValue)()
        Friend MustOverride Function IntersectToNew(OtherRange As Range(Of TValue)) As Range(Of TValue)
        ''' <summary>Extends this range in place by an adjacent range; False when they are not adjacent.</summary>
        Friend MustOverride Function TryMergeIntoSelf(OtherRange As Range(Of TValue)) As Boolean

        Public MustOverride Function IEnumerable_GetEnumerator() As IEnumerator(Of TValue) Implements IEnumerable(Of TValue).GetEnumerator
        Public MustOverride Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator

    End Class

End Namespace
