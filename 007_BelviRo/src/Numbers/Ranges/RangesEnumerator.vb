' Adapts the skip list's node enumerator so callers of the range set walk the stored Range objects
' directly, passing every move, reset and dispose straight to that single underlying enumerator.
Imports BelviRo.Collections
Imports BelviRo.Numbers.Ranges
Imports System.Collections
Imports System.Collections.Generic

Namespace Numbers.Ranges

    ''' <summary>
    ''' Enumerates over a collection of Range objects.
    ''' </summary>
    ''' <seealso cref="System.Collections.IEnumerator" />
    Friend Class RangesEnumerator(Of TValue As IComparable(Of TValue))
        Implements IEnumerator(Of Range(Of TValue))
        Implements IEnumerator

        Private ReadOnly _SkipListEnumerator As IEnumerator(Of SkipListNode(Of RangeKey(Of TValue), Range(Of TValue)))

        Friend Sub New(ByVal SkipListEnumerator As IEnumerator(Of SkipListNode(Of RangeKey(Of TValue), Range(Of TValue))))
            _SkipListEnumerator = SkipListEnumerator
        End Sub

        ''' <inheritdoc/>
        Public ReadOnly Property Current As Range(Of TValue) Implements IEnumerator(Of Range(Of TValue)).Current
            Get
                ' Unwraps the node's Value, so callers receive the very range instance held in the
                ' set; the set freezes the ranges it stores.
                Return _SkipListEnumerator.Current.Value
            End Get
        End Property

        ''' <inheritdoc/>
        Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
            Get
                Return _SkipListEnumerator.Current.Value
            End Get
        End Property

        ''' <inheritdoc/>
        Public Sub Reset() Implements IEnumerator.Reset
            _SkipListEnumerator.Reset()
        End Sub

        ''' <inheritdoc/>
        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Order comes from the skip list's own enumeration over its RangeKey keys.
            Return _SkipListEnumerator.MoveNext()
        End Function

        ''' <inheritdoc/>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Disposing this wrapper also disposes the skip list enumerator it was given.
            _SkipListEnumerator.Dispose()
        End Sub

    End Class

End Namespace
