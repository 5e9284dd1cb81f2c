' Keeps a fixed-length ring of bits whose logical start moves instead of the bits themselves. Get
' and Set add the private offset to a logical index and wrap the sum into the underlying BitArray.
' CircularShift moves that offset and can fill the uncovered logical positions through Set. SetAll
' fills every bit and resets the offset to zero.
Namespace Collections
Public Class CircularBitArray
  ''' <summary>
  ''' Copies the first min(old, new) bits in logical order into physical slots 0 onward, so the copy
  ''' starts unrotated. When growing, the extra slots take ExtendValue if it is given; otherwise
  ''' they stay False, as a new BitArray starts them.
  ''' </summary>
  Sub New(OldBitArray As CircularBitArray, NewLength As Integer, Optional ExtendValue As Boolean? = Nothing)
    _Bits = New BitArray(NewLength)
    For i As Integer = 0 To Math.Min(OldBitArray.Count, Count) - 1
      _Bits.Set(i, OldBitArray.Get(i))
    Next
    If ExtendValue.HasValue AndAlso NewLength > OldBitArray.Count Then
      For i As Integer = OldBitArray.Count To NewLength - 1
        _Bits.Set(i, ExtendValue.Value)
      Next
    End If
  End Sub

  Sub New(Length As Integer)
    _Bits = New BitArray(Length)
  End Sub

  Readonly Property Count As Integer
    Get
      Return _Bits.Count
    End Get
  End Property

  ''' <summary>
  ''' Physical slot of logical index 0, kept in 0 to Count - 1 by the wrap loops.
  ''' </summary>
  Private _Index As Integer
  Private _Bits As BitArray

  <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
  Sub SetAll(Value As Boolean)
    _Index = 0
    _Bits.SetAll(Value)
  End Sub

  <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
  Sub [Set](Index As Integer, Value As Boolean)
    If Index < 0 OrElse Index >= _Bits.Count Then Throw New ArgumentException("Index out of range of CircularBitArray.", NameOf(Index))
    ' Example: with Count 8 and _Index 6, Index 3 becomes 9 and wraps once to physical slot 1.
    Index += _Index
    Do While Index >= _Bits.Count
      Index -= _Bits.Count
    Loop
    _Bits.Set(Index, Value)
  End Sub

  <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
  Function [Get](Index As Integer) As Boolean
    If Index < 0 OrElse Index >= _Bits.Count Then Throw New ArgumentException("Index out of range of CircularBitArray.", NameOf(Index))
    Index += _Index
    Do While Index >= _Bits.Count
      Index -= _Bits.Count
    Loop
    Return _Bits.Get(Index)
  End Function

  Enum Directions
    InsertAtBeginning0 = 0
    InsertAtEnd = 1
  End Enum

  ''' <summary>
  ''' Moves the logical start by Count. Example: length 8, offset 0, InsertAtEnd by 3 gives offset
  ''' 3, so the old first three bits now sit at logical 5 to 7 and are overwritten when Value is
  ''' given. InsertAtBeginning0 instead makes old logical 0 become logical Count. Without Value this
  ''' is a plain rotation, and the wrap loops reduce a Count above the length. With Value and Count
  ''' at least the length, everything is reset through SetAll.
  ''' </summary>
  <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)> _
  Sub CircularShift(Direction As Directions, Count As Integer, Value As Boolean?) '"value" here is kind of like an insert. It's the value you want at the insert point if someone queries for a result within what would be defined as the range of the inserted values.
    If Count < 0 Then Throw New ArgumentException("Cannot insert into CircularBitArray. Count < 0.", NameOf(Count))
    If Count >= _Bits.Count AndAlso Value.HasValue Then
      SetAll(Value.Value)
    Else
      If Direction = Directions.InsertAtBeginning0 Then
        _Index -= Count
        Do While _Index < 0
          _Index += _Bits.Count
        Loop
        If Value.HasValue Then
          For i As Integer = 0 To Count - 1
            [Set](i, Value.Value) 'Value represents the inserted values
          Next
        End If
      Else
        _Index += Count
        Do While _Index >= _Bits.Count
          _Index -= _Bits.Count
        Loop
        If Value.HasValue Then
          For i As Integer = _Bits.Count - 1 To _Bits.Count - Count Step -1
            [Set](i, Value.Value) 'Value represents the inserted values
          Next
        End If
      End If
    End If
  End Sub

End Class

End Namespace
