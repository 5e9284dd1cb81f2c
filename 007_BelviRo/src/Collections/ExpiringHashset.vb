' Keeps a set of items, each of which drops out a fixed time after it was added or re-added. Each
' item's node is shared by a Dictionary for lookup and a LinkedList in timestamp order. Add,
' Remove, Contains, Count, CopyTo and enumeration first call ExpireOld, which trims the oldest end
' and raises ItemExpired for each removed item.
Namespace Collections
Public Class ExpiringHashSet(Of T)
  Implements ICollection(Of T), IReadOnlyCollection(Of T)

  Class ItemEventArgs
    Inherits EventArgs
    Public Property Item As T
    Public Property Age As TimeSpan
  End Class

  Private _ExpireAfter As TimeSpan
  Property TouchOnAddExisting As Boolean = True
  Readonly Property ExpireAfter As TimeSpan
    Get
      Return _ExpireAfter
    End Get
  End Property

  Private Structure ItemAt
    Dim Item As T
    Dim InsertedAt As Long
  End Structure

  ''' <summary>
  ''' Same pairing as the dictionary: lookup by item, plus a list of the same nodes with the oldest
  ''' first.
  ''' </summary>
  Private _Set As Dictionary(Of T, LinkedListNode(Of ItemAt))
  Private _SetByTime As LinkedList(Of ItemAt)

  Private _ExpireAfterTicks As Long
  Sub New(ExpireAfter As TimeSpan)
    _ExpireAfter = ExpireAfter
    ' Window in Stopwatch ticks, compared against GetTimestamp values in ExpireOld.
    _ExpireAfterTicks = Me.ExpireAfter.TotalSeconds * Diagnostics.Stopwatch.Frequency
    _Set = New Dictionary(Of T, LinkedListNode(Of ItemAt))()
    _SetByTime = New LinkedList(Of ItemAt)()
  End Sub


  Sub New(ExpireAfter As TimeSpan, Capacity As Integer)
    _ExpireAfter = ExpireAfter
    _ExpireAfterTicks = Me.ExpireAfter.TotalSeconds * Diagnostics.Stopwatch.Frequency
    _Set = New Dictionary(Of T, LinkedListNode(Of ItemAt))(Capacity)
    _SetByTime = New LinkedList(Of ItemAt)()
  End Sub


  ''' <summary>
  ''' Returns True only for a new item. An existing item is moved to the newest end with a fresh
  ''' timestamp only when TouchOnAddExisting is True.
  ''' </summary>
  Public Function Add(Item As T) As Boolean
    ExpireOld()
    Dim Node As LinkedListNode(Of ItemAt) = Nothing
    If Not _Set.TryGetValue(Item, Node) Then
      _Set.Add(Item, _SetByTime.AddLast(New ItemAt With {.Item = Item, .InsertedAt = Stopwatch.GetTimestamp()}))
      Add = True
    Else
      If TouchOnAddExisting Then
        _SetByTime.Remove(Node)
        Node.Value = New ItemAt With {.Item = Item, .InsertedAt = Stopwatch.GetTimestamp()}
        _SetByTime.AddLast(Node)
      End If
      Add = False
    End If
  End Function

  Public Function Remove(item As T) As Boolean Implements ICollection(Of T).Remove
    ExpireOld()
    Dim Node As LinkedListNode(Of ItemAt) = Nothing
    If _Set.TryGetValue(item, Node) Then
      _SetByTime.Remove(Node)
      _Set.Remove(item)
      Return True
    Else
      Return False
    End If
  End Function

  Public Event ItemExpired As EventHandler(Of ItemEventArgs)

  ''' <summary>
  ''' Removes from the oldest end while InsertedAt is at or before now minus the window, stopping at
  ''' the first newer node. The item is disposed, if it implements IDisposable, before handlers
  ''' receive it.
  ''' </summary>
  Private Sub ExpireOld()
    Dim ThisTimestamp = Stopwatch.GetTimestamp()
    If ThisTimestamp >= _ExpireAfterTicks Then
      Dim Threshold As Long = ThisTimestamp - _ExpireAfterTicks
      Do While _SetByTime.Count > 0
        If _SetByTime.First.Value.InsertedAt <= Threshold Then
          Dim Data = _SetByTime.First.Value
          Dim ExpiredItem = Data.Item
          _Set.Remove(ExpiredItem)
          _SetByTime.RemoveFirst()
          Dim Disposable As IDisposable = TryCast(ExpiredItem, IDisposable)
          If Disposable IsNot Nothing Then Disposable.Dispose()
          RaiseEvent ItemExpired(Me, New ItemEventArgs With {.Item = ExpiredItem,
                                                             .Age = TimeSpan.FromSeconds((ThisTimestamp - Data.InsertedAt) / Stopwatch.Frequency)})
        Else
          Exit Do
        End If
      Loop
    End If
  End Sub


  ''' <summary>
  ''' Exposes the dictionary as an ICollection so that IsReadOnly, which Dictionary implements
  ''' explicitly, can be reached.
  ''' </summary>
  Private ReadOnly Property SetCollection As ICollection(Of KeyValuePair(Of T, LinkedListNode(Of ItemAt)))
    Get
      Return _Set
    End Get
  End Property

  Private Sub ICollection_T_Add(item As T) Implements ICollection(Of T).Add
    Me.Add(item)
  End Sub

  Readonly Property Count As Integer Implements IReadOnlyCollection(Of T).Count
    Get
      ExpireOld()
      Return _Set.Count
    End Get
  End Property

  Readonly Property IsReadOnly As Boolean Implements ICollection(Of T).IsReadOnly
    Get
      Return SetCollection.IsReadOnly
    End Get
  End Property

  ''' <summary>
  ''' Both Count implementations sweep before reading, so they report only items still within their
  ''' window.
  ''' </summary>
  Private ReadOnly Property ICollection_T_Count As Integer Implements ICollection(Of T).Count
    Get
      ExpireOld()
      Return SetCollection.Count
    End Get
  End Property

  ''' <summary>
  ''' Empties both structures with no disposal or ItemExpired events.
  ''' </summary>
  Public Sub Clear() Implements ICollection(Of T).Clear
    _Set.Clear
    _SetByTime.Clear
  End Sub

  Public Sub CopyTo(array() As T, arrayIndex As Integer) Implements ICollection(Of T).CopyTo
    ExpireOld()
    ' Copies items in the dictionary's key enumeration order, which is not guaranteed to match
    ' insertion or time order.
    _Set.Keys.CopyTo(array, arrayIndex)
  End Sub


  Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
    ExpireOld()
    Return _Set.Keys.GetEnumerator
  End Function

  Public Function Contains(item As T) As Boolean Implements ICollection(Of T).Contains
    ExpireOld()
    Return _Set.ContainsKey(item)
  End Function


  Private Function GetEnumeratorDirect() As IEnumerator Implements IEnumerable.GetEnumerator
    ExpireOld()
    Return _Set.Keys.GetEnumerator
  End Function
End Class
End Namespace
