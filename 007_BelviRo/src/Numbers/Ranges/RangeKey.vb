' Wraps a Range so that ranges can be ordered and compared. Any two ranges that overlap compare as
' equal, and ranges that do not overlap are ordered by position.
Namespace Numbers.Ranges
  Public Class RangeKey(Of TValue As IComparable(Of TValue)) _
      : Implements IComparable, IComparable(Of RangeKey(Of TValue))

    Public ReadOnly Property Range As Range(Of TValue)

    Public Sub New(
        Range As Range(Of TValue)
        )
      _Range = Range
    End Sub

    Public Function CompareTo(
        obj As Object
        ) As Integer Implements IComparable.CompareTo
      Dim TheRange = TryCast(obj, RangeKey(Of TValue))
      ' Nothing or any object that is not a RangeKey of the same TValue makes this instance
      ' compare as greater.
      If TheRange Is Nothing Then Return 1
      Return Me.CompareTo(TheRange)
    End Function

    Public Function CompareTo(
        other As RangeKey(Of TValue)
        ) As Integer Implements IComparable(Of RangeKey(Of TValue)).CompareTo
      ' For example, with ranges [1,2] and [3,4], 2 < 3 gives -1. With [1,5] and [3,8], neither
      ' test fires, so the result is 0, even though the ranges are not identical.
      If Me.Range.Last.CompareTo(other.Range.First) < 0 Then Return -1
      If Me.Range.First.CompareTo(other.Range.Last) > 0 Then Return 1
      Return 0
    End Function
  End Class
End Namespace
