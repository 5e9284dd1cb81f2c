Option Explicit On
Option Strict On

Namespace Collections
    ''' <summary>
    ''' List of weak references.
    ''' </summary>
    Public Class WeakList(Of T As {Class}) : Implements IList(Of T)

        ''' <summary>
        ''' Items in the list.
        ''' </summary>
        Private Items As New List(Of WeakReference)

        ''' <summary>
        ''' When set to true, items are automatically removed from the list when 
        ''' one of the item's references have been Added
        ''' </summary>
        Private CleanupOnAdd As Boolean

        ''' <summary>
        ''' When set to true, collection is cleaned up each time an item is removed.
        ''' </summary>
        Private CleanupOnRemove As Boolean

#Region " IList, etc "

        ''' <summary>
        ''' Adds an item.
        ''' </summary>
        ''' <param name="item">Item to add.</param>
        Public Sub Add(item As T) Implements ICollection(Of T).Add

            'Add item.
            Me.Items.Add(New WeakReference(item))

            'Remove dead items, if requested.
            If Me.CleanupOnAdd Then Me.Cleanup()
        End Sub

        ''' <summary>
        ''' Clears the list.
        ''' </summary>
        Public Sub Clear() Implements ICollection(Of T).Clear
            Me.Items.Clear()
        End Sub

        ''' <summary>
        ''' Determines whether the list contains an item.
        ''' </summary>
        ''' <param name="item">Item to search for.</param>
        ''' <returns>True if item exists.</returns>
        Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
            ' Items are matched by reference identity, not Equals. Dead entries are skipped, so
            ' Nothing is never found.
            For ItemIndex As Integer = Me.Items.Count - 1 To 0 Step -1
                Dim TheItem = Me.Items(ItemIndex).Target
                If TheItem IsNot Nothing AndAlso TheItem Is item Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Copies items to an array.
        ''' </summary>
        ''' <param name="array">Array to copy to.</param>
        ''' <param name="arrayIndex">Index into array to copy to.</param>
        Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
            ' Dead entries are skipped and the live ones packed together, so fewer than Count
            ' items may be written.
            For Index As Integer = 0 To Me.Items.Count - 1
                Dim Value = Me.Items(Index).Target
                If Value IsNot Nothing Then
                    array(arrayIndex) = CType(Value, T)
                    arrayIndex += 1
                End If
            Next
        End Sub

        ''' <summary>
        ''' Gets the number of items in the list.
        ''' </summary>
        Public ReadOnly Property Count As Integer Implements ICollection(Of T).Count
            Get
                ' This counts dead entries too, so it can exceed the number of live items until
                ' Cleanup removes them.
                Return Me.Items.Count
            End Get
        End Property

        ''' <summary>
        ''' Always false.
        ''' </summary>
        Public ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Removes an item.
        ''' </summary>
        ''' <param name="item">Item to remove.</param>
        ''' <returns>True if the item was removed.</returns>
        Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove
            ' Scanning backwards keeps RemoveAt from shifting entries not yet visited. With
            ' CleanupOnRemove, dead entries are dropped only from the end down to the match; those
            ' before it stay.
            For ItemIndex As Integer = Me.Items.Count - 1 To 0 Step -1
                Dim ThisItem = Me.Items(ItemIndex)
                Dim TheItem = ThisItem.Target

                'Clear out dead values.
                If TheItem Is Nothing Then
                    If Me.CleanupOnRemove Then Me.Items.RemoveAt(ItemIndex)
                ElseIf TheItem Is item Then
                    Me.Items.RemoveAt(ItemIndex)
                    Return True
                End If
            Next
            Return False
        End Function

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return New WeakListEnumerator(Me.Items.GetEnumerator)
        End Function

        ''' <summary>
        ''' Determines the index of an item.
        ''' </summary>
        ''' <param name="item">Item to search for.</param>
        ''' <returns>Index of item, or -1 if not found.</returns>
        Public Function IndexOf(item As T) As Integer Implements IList(Of T).IndexOf
            For ItemIndex As Integer = Me.Items.Count - 1 To 0 Step -1
                Dim TheItem = Me.Items(ItemIndex).Target
                ' The scan runs from the end, so for an item added more than once the last index
                ' is returned. Indices count dead entries.
                If TheItem IsNot Nothing AndAlso TheItem Is item Then Return ItemIndex
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Inserts an item at an index.
        ''' </summary>
        ''' <param name="index">Position to add item.</param>
        ''' <param name="item">Item to add.</param>
        Public Sub Insert(index As Integer, item As T) Implements IList(Of T).Insert
            ' Only a weak reference is kept, so the item can be collected as soon as the caller
            ' drops its own references. Its entry then stays as a dead slot until it is cleaned
            ' up.
            Me.Items.Insert(index, New WeakReference(item))
        End Sub

        ''' <summary>
        ''' Gets or sets an item at an index.
        ''' </summary>
        ''' <param name="index">Index.</param>
        ''' <returns>Item value.</returns>
        Public Property Item(index As Integer) As T Implements IList(Of T).Item
            Get
                ' This returns Nothing once the target has been collected.
                Return CType(Me.Items(index).Target, T)
            End Get
            Set(value As T)
                ' The slot gets a new weak reference, so the list holds no strong reference to
                ' value.
                Me.Items(index) = New WeakReference(value)
            End Set
        End Property

        ''' <summary>
        ''' Removes an item from the list.
        ''' </summary>
        ''' <param name="index">Index to remove.</param>
        Public Sub RemoveAt(index As Integer) Implements IList(Of T).RemoveAt
            Me.Items.RemoveAt(index)
        End Sub

        Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return New WeakListEnumerator(Me.Items.GetEnumerator)
        End Function

        ''' <summary>
        ''' Enumerator used to iterate through list.
        ''' </summary>
        Private Class WeakListEnumerator : Implements IEnumerator(Of T)

            ''' <summary>
            ''' Reference to the WeakReference enumerator.
            ''' </summary>
            Private ItemsEnumerator As IEnumerator

            Public ReadOnly Property Current As Object Implements IEnumerator.Current
                Get
                    ' A dead entry comes back as Nothing. The target is read on each access, so it
                    ' can turn Nothing between two reads.
                    Return DirectCast(ItemsEnumerator.Current, WeakReference).Target
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                ' This wraps the List enumerator, which throws if the list is changed during
                ' enumeration, including by Cleanup.
                Return Me.ItemsEnumerator.MoveNext
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                Me.ItemsEnumerator.Reset()
            End Sub

            ''' <summary>
            ''' Creates a new instance of the list.
            ''' </summary>
            ''' <param name="ItemsEnumerator">Items enumerator to use.</param>
            Public Sub New(ItemsEnumerator As IEnumerator)
                Me.ItemsEnumerator = ItemsEnumerator
            End Sub

            ''' <summary>
            ''' Gets the current item.
            ''' </summary>
            Private ReadOnly Property Current1 As T Implements IEnumerator(Of T).Current
                Get
                    Return CType(DirectCast(ItemsEnumerator.Current, WeakReference).Target, T)
                End Get
            End Property

            ' IDisposable
            Protected Overridable Sub Dispose(disposing As Boolean)
                If Not Me.disposedValue Then
                End If
                Me.disposedValue = True
            End Sub

            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
                Me.Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

            ' To detect redundant calls
            Private disposedValue As Boolean
        End Class

#End Region

        ''' <summary>
        ''' Removes all dead references in the list.
        ''' </summary>
        Public Sub Cleanup()

            'Crawl through list and clean it up.
            For ItemIndex As Integer = Me.Items.Count - 1 To 0 Step -1

                'Clear out dead values.
                If Me.Items(ItemIndex).Target Is Nothing Then Me.Items.RemoveAt(ItemIndex)
            Next
        End Sub

        ''' <summary>
        ''' Creates a new instance of the list with default values.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Creates a new instance of the list.
        ''' </summary>
        ''' <param name="CleanupOnAdd">When set to true, items are automatically removed from the list when one of the item's references have been Added.</param>
        ''' <param name="CleanupOnRemove">When set to true, collection is cleaned up each time an item is removed.</param>
        Public Sub New(CleanupOnAdd As Boolean, CleanupOnRemove As Boolean)
            ' With CleanupOnAdd, every Add ends with a full scan of the list.
            Me.CleanupOnAdd = CleanupOnAdd
            Me.CleanupOnRemove = CleanupOnRemove
        End Sub

    End Class

End Namespace
