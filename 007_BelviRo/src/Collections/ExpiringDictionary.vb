' Maps keys to values that drop out a fixed time after they were last added or touched. Each entry
' lives in one LinkedListNode that is shared by a Dictionary for lookup and a LinkedList ordered
' by timestamp. Most members first call ExpireOld, which trims the old end of that list and raises
' ItemExpired for each removed pair. Expiry is therefore lazy and happens on access, not on a
' timer.
Namespace Collections
Public Class ExpiringDictionary(Of TKey, TValue)
  Implements IDictionary(Of TKey, TValue)

  Class ItemEventArgs
    Inherits EventArgs
    Public Property Key As TKey
    Public Property Value As TValue
    Public Property Age As TimeSpan
  End Class

  Private _ExpireAfter As TimeSpan
  Property TouchOnAddExisting As Boolean = True
  Readonly Property ExpireAfter As TimeSpan
    Get
      Return _ExpireAfter
    End Get
  End Property

  ''' <summary>
  ''' InsertedAt holds a Stopwatch timestamp, so ages are measured on the Stopwatch clock rather
  ''' than wall time.
  ''' </summary>
  Private Structure ItemAt
    Dim Key As TKey
    Dim Value As TValue
    Dim InsertedAt As Long
  End Structure

  ''' <summary>
  ''' _Data finds a key's node. _DataByTime holds the same nodes oldest first, because every insert
  ''' or refresh appends with the current timestamp. Any removal must update both.
  ''' </summary>
  Private _Data As Dictionary(Of TKey, LinkedListNode(Of ItemAt))
  Private _DataByTime As LinkedList(Of ItemAt)

  Private _ExpireAfterTicks As Long
  Sub New(ExpireAfter As TimeSpan)
    _ExpireAfter = ExpireAfter
    ' Converts the window to Stopwatch ticks; for example, 2.5 s at a frequency of 10,000,000
    ' gives 25,000,000.
    _ExpireAfterTicks = Me.ExpireAfter.TotalSeconds * Diagnostics.Stopwatch.Frequency
    _Data = New Dictionary(Of TKey, LinkedListNode(Of ItemAt))()
    _DataByTime = New LinkedList(Of ItemAt)()
  End Sub

  Sub New(ExpireAfter As TimeSpan, Capacity As Integer)
    _ExpireAfter = ExpireAfter
    _ExpireAfterTicks = Me.ExpireAfter.TotalSeconds * Diagnostics.Stopwatch.Frequency
    _Data = New Dictionary(Of TKey, LinkedListNode(Of ItemAt))(Capacity)
    _DataByTime = New LinkedList(Of ItemAt)()
  End Sub

  ''' <summary>
  ''' Returns True only when the key was new. For an existing key with TouchOnAddExisting False,
  ''' neither the value nor the timestamp changes. Otherwise the node is detached, given a whole new
  ''' ItemAt (a structure, so its fields cannot be edited in place) and appended, which keeps the
  ''' list in time order.
  ''' </summary>
  Public Function [Set](key As TKey, value As TValue) As Boolean
    ExpireOld()
    Dim Node As LinkedListNode(Of ItemAt) = Nothing
    If Not _Data.TryGetValue(key, Node) Then
      _Data.Add(key, _DataByTime.AddLast(New ItemAt With {.Key = key, .Value = value, .InsertedAt = Stopwatch.GetTimestamp()}))
      [Set] = True
    Else
      If TouchOnAddExisting Then
        _DataByTime.Remove(Node)
        Node.Value = New ItemAt With {.Key = key, .Value = value, .InsertedAt = Stopwatch.GetTimestamp()}
        _DataByTime.AddLast(Node)
      End If
      [Set] = False
    End If
  End Function

  Public Function Remove(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).Remove
    ExpireOld()
    Dim Node As LinkedListNode(Of ItemAt) = Nothing
    If _Data.TryGetValue(key, Node) Then
      _DataByTime.Remove(Node)
      _Data.Remove(key)
      Remove = True
    Else
      Remove = False
    End If
  End Function

  Public Event ItemExpired As EventHandler(Of ItemEventArgs)
  ''' <summary>
  ''' Sweeps from the oldest end and stops at the first entry newer than now minus the window;
  ''' stopping there is valid because the list is in time order. The outer check skips sweeping
  ''' until the clock has passed one window length, so the threshold is never negative. Key and
  ''' value are disposed before ItemExpired is raised. Age is the elapsed ticks divided by the
  ''' frequency.
  ''' </summary>
  Private Sub ExpireOld()
    Dim ThisTimestamp = Stopwatch.GetTimestamp()
    If ThisTimestamp >= _ExpireAfterTicks Then
      Dim Threshold As Long = ThisTimestamp - _ExpireAfterTicks
      Do While _DataByTime.Count > 0
        If _DataByTime.First.Value.InsertedAt <= Threshold Then
          Dim Data = _DataByTime.First.Value
          _Data.Remove(Data.Key)
          _DataByTime.RemoveFirst()
          Dim Disposable As IDisposable = TryCast(Data.Key, IDisposable)
          If Disposable IsNot Nothing Then Disposable.Dispose()
          Disposable = TryCast(Data.Value, IDisposable)
          If Disposable IsNot Nothing Then Disposable.Dispose()
          RaiseEvent ItemExpired(Me, New ItemEventArgs With {.Key = Data.Key, .Value = Data.Value,
                                                             .Age = TimeSpan.FromSeconds((ThisTimestamp - Data.InsertedAt) / Stopwatch.Frequency)})
        Else
          Exit Do
        End If
      Loop
    End If
  End Sub

  ''' <summary>
  ''' Moves an existing key to the newest end with the current time and keeps its value. It does not
  ''' sweep first, so an entry past its window but not yet removed is renewed. Unknown keys are
  ''' ignored.
  ''' </summary>
  Sub Touch(Key As TKey)
    Dim Node As LinkedListNode(Of ItemAt) = Nothing
    If _Data.TryGetValue(Key, Node) Then
      _DataByTime.Remove(Node)
      Node.Value = New ItemAt With {.Key = Key, .Value = Node.Value.Value, .InsertedAt = Stopwatch.GetTimestamp()}
      _DataByTime.AddLast(Node)
    End If
  End Sub

  ''' <summary>
  ''' Builds a lazy projection that unwraps node, then ItemAt, then value; the sweep runs when the
  ''' property is read.
  ''' </summary>
  Private ReadOnly Property KeyValues As IEnumerable(Of KeyValuePair(Of TKey, TValue))
    Get
      ExpireOld()
      Return _Data.Select(Function(KV) New KeyValuePair(Of TKey, TValue)(KV.Key, KV.Value.Value.Value))
    End Get
  End Property

  Public Function IEnumerable_GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
    ExpireOld()
    Return KeyValues.GetEnumerator()
  End Function

  Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    ExpireOld()
    Return KeyValues.GetEnumerator()
  End Function

  Public Sub Add(item As KeyValuePair(Of TKey, TValue)) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Add
    ExpireOld()
    ' The sweep runs before the duplicate check, so a key whose window has passed can be added
    ' again instead of throwing.
    If _Data.ContainsKey(item.Key) Then Throw New ArgumentException("Key already exists.", NameOf(item))
    [Set](item.Key, item.Value)
  End Sub

  ''' <summary>
  ''' Drops both structures without disposing entries or raising ItemExpired.
  ''' </summary>
  Public Sub Clear() Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Clear
    _Data = New Dictionary(Of TKey, LinkedListNode(Of ItemAt))
    _DataByTime = New LinkedList(Of ItemAt)
  End Sub

  Public Function Contains(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Contains
    ExpireOld()
    ' Does a linear scan in which KeyValuePair equality compares both key and value.
    Return KeyValues.Contains(item)
  End Function

  Public Sub CopyTo(array() As KeyValuePair(Of TKey, TValue), arrayIndex As Integer) Implements ICollection(Of KeyValuePair(Of TKey, TValue)).CopyTo
    ExpireOld()
    KeyValues.ToArray.CopyTo(array, arrayIndex)
  End Sub

  Public Function Remove(item As KeyValuePair(Of TKey, TValue)) As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Remove
    Return Remove(item.Key)
  End Function

  ReadOnly Property Count As Integer Implements ICollection(Of KeyValuePair(Of TKey, TValue)).Count
    Get
      ExpireOld()
      Return _Data.Count
    End Get
  End Property

  ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of KeyValuePair(Of TKey, TValue)).IsReadOnly
    Get
      Return False
    End Get
  End Property

  Public Function ContainsKey(key As TKey) As Boolean Implements IDictionary(Of TKey, TValue).ContainsKey
    ExpireOld()
    Return _Data.ContainsKey(key)
  End Function

  Public Sub Add(key As TKey, value As TValue) Implements IDictionary(Of TKey, TValue).Add
    ExpireOld()
    If _Data.ContainsKey(key) Then Throw New ArgumentException("Key already exists.", NameOf(key))
    [Set](key, value)
  End Sub

  Public Function TryGetValue(key As TKey, ByRef value As TValue) As Boolean Implements IDictionary(Of TKey, TValue).TryGetValue
    ExpireOld()
    Dim Node As LinkedListNode(Of ItemAt) = Nothing
    If _Data.TryGetValue(key, Node) Then
      value = Node.Value.Value
      Return True
    Else
      value = Nothing
      Return False
    End If
  End Function

  Default Public Property Item(key As TKey) As TValue Implements IDictionary(Of TKey, TValue).Item
    Get
      ExpireOld()
      ' Throws KeyNotFoundException for a missing or just-expired key. The setter goes through
      ' Set, so TouchOnAddExisting also governs it.
      Return _Data(key).Value.Value
    End Get
    Set(Value As TValue)
      [Set](key, Value)
    End Set
  End Property

  ReadOnly Property Keys As ICollection(Of TKey) Implements IDictionary(Of TKey, TValue).Keys
    Get
      ExpireOld()
      ' Returns the inner dictionary's live key view, whereas Values copies into a new list.
      Return _Data.Keys
    End Get
  End Property

  ReadOnly Property Values As ICollection(Of TValue) Implements IDictionary(Of TKey, TValue).Values
    Get
      ExpireOld()
      Return _Data.Values.Select(Function(V) V.Value.Value).ToList()
    End Get
  End Property

End Class
End Namespace
