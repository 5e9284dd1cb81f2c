Option Explicit On
Option Strict On
Imports System.Runtime.InteropServices

Namespace Collections
    ' Class representing a skip list.
    ' https://old.openbookproject.net/py4fun/skipL/skip1.html
    ' https://en.wikipedia.org/wiki/Skip_list
    ' This collection is not thread safe.
    Public Class SkipList(Of TKey As IComparable(Of TKey), TValue) : Implements IEnumerable(Of SkipListNode(Of TKey, TValue))

        ''' <summary>
        ''' Gets the maximum number of entries that can be inserted in the skip list before the efficiency starts falling off.
        ''' </summary>
        Public ReadOnly Property MaximumEfficientEntries As Numerics.BigInteger
            Get
                ' Two to the power of the layer count. For example, 16 layers give 65536, matching
                ' the default capacity, and a capacity of 1000 gives 10 layers and 1024.
                Return System.Numerics.BigInteger.Pow(2, Me.MaximumHeight)
            End Get
        End Property

        ''' <summary>
        ''' Gets the maximum number of layers the skip list can grow to.
        ''' </summary>
        Public ReadOnly Property MaximumHeight As Integer
            Get
                Return Me._MaximumHeight
            End Get
        End Property
        Private _MaximumHeight As Integer

        ''' <summary>
        ''' Gets the current number of levels in the skip list.
        ''' </summary>
        Public ReadOnly Property CurrentHeight As Integer
            Get
                ' The header level is -1 when the list is empty, so this returns 0 then.
                Return Me._Header.Level + 1
            End Get
        End Property

        Private _Header As SkipListNode(Of TKey, TValue)

        ''' <summary>
        ''' Instance of random number generator used for generating levels.
        ''' </summary>
        Private _Rand As New SecureRandom

        ''' <summary>
        ''' Event that fires when the collection is changed.
        ''' </summary>
        Public Event Collection_ChangedWeak As EventHandler(Of Collection_ChangedEventArgs)

        ''' <summary>
        ''' Initializes a new instance of the skip list.
        ''' </summary>
        ''' <param name="Capacity">Maximum capacity of the skiplist.</param>
        Public Sub New(Optional ByVal Capacity As Long = CLng(2 ^ 16))

            'Create skip list header.
            Me._MaximumHeight = CInt(Math.Ceiling(Math.Log(Capacity, 2)))
            ' MaximumHeight is log2(Capacity) rounded up, so 1000 gives 10 and the default 65536
            ' gives 16. The header gets slots 0 to MaximumHeight - 1 and starts at level -1, with
            ' no layers in use.
            Me._Header = New SkipListNode(Of TKey, TValue)(Me.MaximumHeight - 1)
            Me._Header.IsInserted = True
            ' IsHeader lets PreviousNode report Nothing instead of exposing the header.
            Me._Header.IsHeader = True

        End Sub

        ''' <summary>
        ''' Clears the skip list.
        ''' </summary>
        Public Sub Clear()
            'Mark existing nodes as removed.
            Dim OldNode As SkipListNode(Of TKey, TValue) = Me._Header.NextNode
            Do While OldNode IsNot Nothing
                OldNode.IsInserted = False
                OldNode = OldNode.NextNode
            Loop

            'Create skip list header.
            Me._Header = New SkipListNode(Of TKey, TValue)(Me.MaximumHeight - 1)
            ' A new header replaces the old one, so no existing node can be reached from this list
            ' any more. Open enumerators still hold the old header and are stopped by the change
            ' event raised below.
            Me._Header.IsInserted = True
            Me._Header.IsHeader = True
            Me.CountValue = 0
            RaiseEvent Collection_ChangedWeak(Me, New Collection_ChangedEventArgs)
        End Sub

        ''' <summary>
        ''' Generates a random level based on a geometric distribution.
        ''' </summary>
        ''' <returns>New random level, usually a small number.</returns>
        Private Function GenerateNewLevel() As Integer

            'Return forced level during unit tests.
            If Me.ForceLevel IsNot Nothing Then Return Me.ForceLevel.Value

            'Calculate level. Levels are distributed geometrically.
            Dim Count As Integer = 0
            ' A pass adds a level while the draw is below 0.5. If NextDouble is uniform on 0 to 1,
            ' a level of at least k comes up with chance 1 in 2^k. The cap keeps the level within
            ' the slots every node has, so with MaximumHeight 16 the level is 0 to 15.
            While Me._Rand.NextDouble < 0.5 AndAlso Count < Me.MaximumHeight - 1 : Count += 1 : End While
            Return Count
        End Function

        ''' <summary>
        ''' Adds a new key/value to the skip list.
        ''' </summary>
        ''' <param name="Key">Key.</param>
        ''' <param name="Value">Value.</param>
        ''' <returns>The node that was inserted into the skip list.</returns>
        Public Function Add(ByVal Key As TKey, ByVal Value As TValue) As SkipListNode(Of TKey, TValue)

            'Key cannot be null.
            If Key Is Nothing Then Throw New ArgumentNullException("Key")

            'Prepare references to previous node for each layer.
            Dim PreviousNodes(Me.MaximumHeight - 1) As SkipListNode(Of TKey, TValue)

            'Locate the node that immediately proceeds the key.
            Dim ThisNode As SkipListNode(Of TKey, TValue) = Me._Header
            ' On an empty list the header level is -1, so this walk is skipped. The block below
            ' then fills every predecessor slot the new node needs with the header.
            For Index As Integer = Me._Header.Level To 0 Step -1

                'Locate the node just before the requested key.
                While ThisNode.SubNodes(Index).NextNode IsNot Nothing AndAlso
                                ThisNode.SubNodes(Index).NextNode.Key.CompareTo(Key) < 0
                    ThisNode = ThisNode.SubNodes(Index).NextNode
                End While
                ' PreviousNodes(Index) ends as the rightmost node on this level whose key is below
                ' Key. The new node goes right after it.
                PreviousNodes(Index) = ThisNode
            Next

            'Keys must be unique.
            Dim TestKey As TKey
            ' After the walk, ThisNode is the last node with a key below Key, or the header. Its
            ' level-0 successor is therefore the first key not below Key, and only that node can
            ' be equal.
            Dim NextNode = ThisNode.NextNode
            If NextNode IsNot Nothing Then
                TestKey = NextNode.Key
                ' The check runs before the header level or any link changes, so a rejected
                ' duplicate leaves the list exactly as it was.
                If TestKey.CompareTo(Key) = 0 Then Throw New ArgumentException("Cannot add value to skip list. That key already exists.")
            End If

            'Generate level and update header level if necessary.
            Dim NewLevel As Integer = Me.GenerateNewLevel
            ' Levels above the header's current height hold no nodes yet, so the header is the
            ' predecessor there. For example, with the header at level 2 and a new level of 4,
            ' levels 3 and 4 link straight from the header.
            If NewLevel > Me._Header.Level Then

                'Populate new subnode slots.
                For Index As Integer = Me._Header.Level + 1 To NewLevel
                    PreviousNodes(Index) = Me._Header
                Next
                Me._Header.Level = NewLevel
            End If

            'Insert node into skiplist. Generate a new node.
            Dim NewNode = New SkipListNode(Of TKey, TValue)(Me.MaximumHeight - 1, Key, Value)
            ' The node has slots for every possible level, but only 0 through Level get linked.
            ' The rest stay Nothing.
            NewNode.Level = NewLevel

            'Set new node references up to new level.
            For Index As Integer = 0 To NewLevel

                'Adjust references
                NewNode.SubNodes(Index).PreviousNode = PreviousNodes(Index)
                ' The successor's back link and the new node's forward link are both read through
                ' the predecessor's current forward link, so both must be set before that link is
                ' overwritten below.
                If PreviousNodes(Index).SubNodes(Index).NextNode IsNot Nothing Then _
                        PreviousNodes(Index).SubNodes(Index).NextNode.SubNodes(Index).PreviousNode = NewNode
                NewNode.SubNodes(Index).NextNode = PreviousNodes(Index).SubNodes(Index).NextNode
                ' This is the last step at this level. Only now can the new node be reached going
                ' forward from its predecessor.
                PreviousNodes(Index).SubNodes(Index).NextNode = NewNode
            Next

            'Mark new node as inserted in the skip list.
            NewNode.IsInserted = True

            'Increment count.
            Me.CountValue += 1

            'Raise collection changed event.
            RaiseEvent Collection_ChangedWeak(Me, New Collection_ChangedEventArgs)

            'Return newly inserted node.
            Return NewNode
        End Function

        ''' <summary>
        ''' Removes an entry from the skip list.
        ''' </summary>
        ''' <param name="Key">Key.</param>
        ''' <returns>True if removed and false if not.</returns>
        Public Function Remove(ByVal Key As TKey) As Boolean

            'Key cannot be null.
            If Key Is Nothing Then Throw New ArgumentNullException("Key")

            'Try to locate node. Remove it.
            Dim Node As SkipListNode(Of TKey, TValue) = Nothing
            ' The lookup uses the default comparer, which follows the TKey.CompareTo ordering Add
            ' used to place nodes.
            If Me.TryGetNode(Key, Node, Nothing) Then
                Me.Remove(Node)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Removes a node from the skip list.
        ''' </summary>
        ''' <param name="Node">Node to remove.</param>
        Public Sub Remove(Node As SkipListNode(Of TKey, TValue))

            'Make sure node was inserted in this skip list.
            If Node.IsInserted = False Then Throw New ArgumentException("Node cannot be removed from skip list, it was already removed.")

            'Adjust pointers.
            For LevelIndex As Integer = 0 To Node.Level
                ' Each level the node occupies is unlinked: the successor points back to the
                ' node's predecessor, and the predecessor points forward to the node's successor.
                ' The predecessor is never Nothing, since the header stands before every node.
                If Node.SubNodes(LevelIndex).NextNode IsNot Nothing Then Node.SubNodes(LevelIndex).NextNode.SubNodes(LevelIndex).PreviousNode = Node.SubNodes(LevelIndex).PreviousNode
                Node.SubNodes(LevelIndex).PreviousNode.SubNodes(LevelIndex).NextNode = Node.SubNodes(LevelIndex).NextNode
            Next

            'Mark node as removed.
            Node.IsInserted = False

            'Remove unused layers in the header.
            Do While Me._Header.Level >= 0 AndAlso Me._Header.SubNodes(Me._Header.Level).NextNode Is Nothing
                ' A level whose header link is empty holds no nodes, so the header shrinks until
                ' its top level is in use. On an empty list this stops at -1, and the Level >= 0
                ' test runs first so SubNodes(-1) is never read.
                Me._Header.Level -= 1
            Loop

            'Decrement count.
            Me.CountValue -= 1

            'Raise collection changed event.
            RaiseEvent Collection_ChangedWeak(Me, New Collection_ChangedEventArgs)
        End Sub

        ''' <summary>
        ''' Gets or sets the value for a given key.
        ''' </summary>
        ''' <param name="Key">Key to look up.</param>
        ''' <returns></returns>
        Default Public Property Item(Key As TKey) As TValue
            Get
                Dim TempValue As TValue
                If Me.TryGetValue(Key, TempValue) Then
                    Return TempValue
                Else
                    Throw New KeyNotFoundException
                End If
            End Get
            Set(value As TValue)

                'Remove key if it exists.
                Me.Remove(Key)

                'Add value.
                Me.Add(Key, value)
            End Set
        End Property

        ''' <summary>
        ''' Number of items stored in the list.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return Me.CountValue
            End Get
        End Property
        Private CountValue As Integer

        ''' <summary>
        ''' Determines whether a key exists in the skip list.
        ''' </summary>
        ''' <param name="Key">Key.</param>
        ''' <returns>True if masters list contains key.</returns>
        Public Function ContainsKey(Key As TKey) As Boolean
            Dim Node As SkipListNode(Of TKey, TValue) = Nothing
            Return Me.TryGetNode(Key, Node, Nothing)
        End Function

        ''' <summary>
        ''' Returns the first element in the list.
        ''' </summary>
        ''' <returns>First element in the skip list.</returns>
        Public Function First() As SkipListNode(Of TKey, TValue)
            ' This is the header's level-0 link, so it is Nothing on an empty list.
            Return Me._Header.NextNode
        End Function

        ''' <summary>
        ''' Returns the last element in the list.
        ''' </summary>
        ''' <returns>Last element in the skip list.</returns>
        Public Function Last() As SkipListNode(Of TKey, TValue)

            'Nothing in the list.
            If Me._Header.NextNode Is Nothing Then Return Nothing

            'Crawl to last node.
            Dim LastNode = Me._Header
            ' The empty-list return above is needed because the header level is then -1 and
            ' SubNodes(-1) would be read. The walk moves right along the highest level, drops a
            ' level at each end, and stops at the end of level 0.
            Dim LevelIndex As Integer = LastNode.Level
            Do
                Dim ThisNextNode = LastNode.SubNodes(LevelIndex).NextNode
                If ThisNextNode IsNot Nothing Then
                    LastNode = ThisNextNode
                ElseIf LevelIndex = 0 Then
                    Return LastNode
                Else
                    LevelIndex -= 1
                End If
            Loop
        End Function

        ''' <summary>
        ''' Attempts to locate a node in the list.
        ''' </summary>
        ''' <param name="Key">Key to locate.</param>
        ''' <param name="Node">Node returned upon success.</param>
        ''' <param name="KeyComparer">Comparer used to compare keys.</param>
        ''' <returns>True if key found, false if not.</returns>
        Public Function TryGetNode(ByVal Key As TKey, <Out> ByRef Node As SkipListNode(Of TKey, TValue),
                           Optional KeyComparer As IComparer(Of TKey) = Nothing) As Boolean

            'Use default comparer, if null.
            If KeyComparer Is Nothing Then KeyComparer = System.Collections.Generic.Comparer(Of TKey).Default

            'Locate the node that immediately proceeds the key.
            Dim ThisNode = Me._Header
            ' A supplied comparer must order keys the same way as TKey.CompareTo, which Add used
            ' to place them. Otherwise the walk can step past the key and report it missing.
            For Index As Integer = Me._Header.Level To 0 Step -1

                'Move forward until key is less than or equal to the specified key.
                While ThisNode.SubNodes(Index).NextNode IsNot Nothing AndAlso
                                KeyComparer.Compare(ThisNode.SubNodes(Index).NextNode.Key, Key) < 0
                    ThisNode = ThisNode.SubNodes(Index).NextNode
                End While
            Next

            'Determine whether match is found.
            ThisNode = ThisNode.NextNode
            ' ThisNode is now the first node whose key is not below Key. It matches only if the
            ' keys are equal.
            If ThisNode IsNot Nothing AndAlso
                    KeyComparer.Compare(ThisNode.Key, Key) = 0 Then
                Node = ThisNode
                Return True
            Else
                Node = Nothing
                Return False
            End If
        End Function

        ''' <summary>
        ''' Attempts to get a value from the list.
        ''' </summary>
        ''' <param name="Key">Key to search for.</param>
        ''' <param name="Value">Value to populate on success.</param>
        ''' <param name="KeyComparer">Comparer object used to compare keys.</param>
        ''' <returns>True if value is found, false if not.</returns>
        Public Function TryGetValue(Key As TKey, <Out> ByRef Value As TValue,
                                       Optional KeyComparer As IComparer(Of TKey) = Nothing) As Boolean
            Dim Node As SkipListNode(Of TKey, TValue) = Nothing
            If Me.TryGetNode(Key, Node, KeyComparer) Then
                Value = Node.Value
                Return True
            Else
                Value = Nothing
                Return False
            End If

        End Function

        ''' <summary>
        ''' Attempts to find a node greater than a key.
        ''' </summary>
        ''' <param name="Key">Key to get next of.</param>
        ''' <param name="Node">Node to get.</param>
        ''' <returns>True if node is found, false if not.</returns>
        Public Function TryGetNodeGreaterThan(ByVal Key As TKey, <Out> ByRef Node As SkipListNode(Of TKey, TValue),
                                         Optional KeyComparer As IComparer(Of TKey) = Nothing) As Boolean

            'Use default comparer, if null.
            If KeyComparer Is Nothing Then KeyComparer = System.Collections.Generic.Comparer(Of TKey).Default

            'Locate the node that immediately proceeds the key.
            Dim ThisNode = Me._Header
            For Index As Integer = Me._Header.Level To 0 Step -1

                'Move forward until key is less than or equal to the specified key.
                While ThisNode.SubNodes(Index).NextNode IsNot Nothing AndAlso
                                KeyComparer.Compare(ThisNode.SubNodes(Index).NextNode.Key, Key) < 0
                    ThisNode = ThisNode.SubNodes(Index).NextNode
                End While
            Next

            'Determine whether match is found.
            ThisNode = ThisNode.NextNode
            ' Keys are unique, so stepping past one equal node is enough to reach the first key
            ' strictly greater than Key.
            If ThisNode IsNot Nothing Then

                'If key is found, go forward one more.
                If KeyComparer.Compare(ThisNode.Key, Key) = 0 Then ThisNode = ThisNode.NextNode

                'If this node exists greater, than return true.
                If ThisNode IsNot Nothing Then
                    Node = ThisNode
                    Return True
                Else
                    Node = Nothing
                    Return False
                End If
            Else
                Node = Nothing
                Return False
            End If
        End Function

        ''' <summary>
        ''' Attempts to find a node less than a key.
        ''' </summary>
        ''' <param name="Key">Key to get next of.</param>
        ''' <param name="Node">Node to get.</param>
        ''' <returns>True if node is found, false if not.</returns>
        Public Function TryGetNodeLessThan(ByVal Key As TKey, <Out> ByRef Node As SkipListNode(Of TKey, TValue),
                                         Optional KeyComparer As IComparer(Of TKey) = Nothing) As Boolean

            'Use default comparer, if null.
            If KeyComparer Is Nothing Then KeyComparer = System.Collections.Generic.Comparer(Of TKey).Default

            'Locate the node that immediately proceeds the key.
            Dim ThisNode = Me._Header
            ' The walk ends on the last node with a key strictly below Key, or on the header when
            ' there is none. A node equal to Key is never returned.
            For Index As Integer = Me._Header.Level To 0 Step -1

                'Move forward until key is less than or equal to the specified key.
                While ThisNode.SubNodes(Index).NextNode IsNot Nothing AndAlso
                                KeyComparer.Compare(ThisNode.SubNodes(Index).NextNode.Key, Key) < 0
                    ThisNode = ThisNode.SubNodes(Index).NextNode
                End While
            Next

            'Determine whether node has returned the smallest key.
            If ThisNode IsNot Nothing AndAlso Not ThisNode.IsHeader Then
                Node = ThisNode
                Return True
            Else
                Node = Nothing
                Return False
            End If
        End Function

        ''' <summary>
        ''' Event arguments passed to the list changed event.
        ''' </summary>
        Public Class Collection_ChangedEventArgs : Inherits EventArgs

            ''' <summary>
            ''' Creates an instance of Collection Changed event.
            ''' </summary>
            Public Sub New()
            End Sub
        End Class

#Region " Enumeration "

        ''' <summary>
        ''' Returns an enumerator for the collection.
        ''' </summary>
        ''' <returns></returns>
        Public Function GetEnumerator() As IEnumerator(Of SkipListNode(Of TKey, TValue)) _
         Implements IEnumerable(Of SkipListNode(Of TKey, TValue)).GetEnumerator
            ' The enumerator starts on the header, before the first node, and listens for changes
            ' until it is disposed.
            Return New SkipListEnumerator(Of TKey, TValue)(Me, Me._Header)
        End Function

        ''' <summary>
        ''' Returns an enumerator for the collection.
        ''' </summary>
        ''' <returns></returns>
        Private Function GetEnumerator1() As System.Collections.IEnumerator _
         Implements System.Collections.IEnumerable.GetEnumerator
            Return New SkipListEnumerator(Of TKey, TValue)(Me, Me._Header)
        End Function

#End Region
#Region "Testing"

        Private Property ForceLevel As Integer?

        ''' <summary>
        ''' Validates the entire structure of the skip list. This is used for unit tests.
        ''' </summary>
        Private Sub Validate()

            'Validate nodes.
            Dim Count As Integer = -1
            Dim Node As SkipListNode(Of TKey, TValue) = Me._Header
            Do While Node IsNot Nothing
                Me.ValidateNode(Node)
                Node = Node.NextNode
                Count += 1
            Loop
        End Sub

        ''' <summary>
        ''' Valides a node.
        ''' </summary>
        ''' <param name="Node">Node to validate.</param>
        Private Sub ValidateNode(Node As SkipListNode(Of TKey, TValue))

            'Walk pointers at every layer.
            Dim ThisNode As SkipListNode(Of TKey, TValue) = Node
            Dim HeaderNode As SkipListNode(Of TKey, TValue) = Me._Header
            For LayerIndex As Integer = 0 To Node.Level

                If Node IsNot Me._Header Then
                    Dim PreviousNode As SkipListNode(Of TKey, TValue) = Node.SubNodes(LayerIndex).PreviousNode
                    HeaderNode = Me._Header
                End If

                If Node.SubNodes(LayerIndex).NextNode IsNot Nothing Then
                    Dim ForwardNode As SkipListNode(Of TKey, TValue) = Node
                    HeaderNode = Me._Header
                End If

            Next

            For LayerIndex As Integer = Node.Level + 1 To Me.MaximumHeight - 1
            Next

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' Enumerator used to enumerate through skip list.
    ''' </summary>
    ''' <typeparam name="TKey">Collection key type.</typeparam>
    ''' <typeparam name="TValue">Collection value type.</typeparam>
    Public Class SkipListEnumerator(Of TKey As IComparable(Of TKey), TValue) : Implements IEnumerator(Of SkipListNode(Of TKey, TValue))

        ''' <summary>
        ''' Master reference point. May be used to reinitialize the enumerator.
        ''' </summary>
        Private _Header As SkipListNode(Of TKey, TValue)

        ''' <summary>
        ''' True if the collection has been modified.
        ''' </summary>
        Private _CollectionChanged As Boolean

        ''' <summary>
        ''' Initializes a new instance.
        ''' </summary>
        ''' <param name="SkipListHeader">Master reference point for this enumerator.</param>
        Public Sub New(SkipList As SkipList(Of TKey, TValue), SkipListHeader As SkipListNode(Of TKey, TValue))
            Me._Current = SkipListHeader
            Me._Header = SkipListHeader
            Me._SkipList = SkipList
            ' The list holds this handler, and through it the enumerator, until Dispose removes
            ' it. Any Add, Remove, Clear or Item set after this makes MoveNext and Reset throw.
            AddHandler SkipList.Collection_ChangedWeak, AddressOf Me.Collection_Changed
        End Sub

        ''' <summary>
        ''' Marks an enumeration as being invalid after the collection has been modified.
        ''' </summary>
        ''' <param name="sender">Sender.</param>
        ''' <param name="e">Arguments.</param>
        Private Sub Collection_Changed(ByVal sender As Object,
                            ByVal e As SkipList(Of TKey, TValue).Collection_ChangedEventArgs)
            ' The flag is never cleared, so after a change the enumerator cannot be used again,
            ' not even through Reset.
            Me._CollectionChanged = True
        End Sub

#Region " Enumeration "

        ''' <summary>
        ''' Reference to current item.
        ''' </summary>        
        Private _Current As SkipListNode(Of TKey, TValue) = Nothing

        ''' <summary>
        ''' Gets the current item.
        ''' </summary>
        ''' <returns>Current item.</returns>
        Public ReadOnly Property Current() As SkipListNode(Of TKey, TValue) Implements IEnumerator(Of SkipListNode(Of TKey, TValue)).Current
            Get
                If Me.disposedValue Then Throw New System.ObjectDisposedException("SkipListEnumerator")
                ' Before the first MoveNext the position is the header, and after the last node it
                ' is Nothing. Neither has an item to return.
                If Me._Current Is Nothing OrElse Me._Current.Key Is Nothing Then Throw New InvalidOperationException
                Return Me._Current
            End Get
        End Property

        ''' <summary>
        ''' Gets the current item.
        ''' </summary>
        ''' <returns>Current item.</returns>
        Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
            Get
                If Me.disposedValue Then Throw New System.ObjectDisposedException("SkipListEnumerator")
                If Me._Current.Key Is Nothing Then Throw New InvalidOperationException
                Return Me._Current
            End Get
        End Property

        ''' <summary>
        ''' Resets the enumerator.
        ''' </summary>
        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            If Me.disposedValue Then Throw New System.ObjectDisposedException("SkipListEnumerator")
            If Me._CollectionChanged Then Throw New InvalidOperationException("Skip list was modified while an enumeration was taking place.")
            ' This goes back to the header captured at construction, before the first node.
            Me._Current = Me._Header
        End Sub

        ''' <summary>
        ''' Attempts to move to the next cell.
        ''' </summary>
        ''' <returns>True if a new item exists, and false if not.</returns>
        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            If Me.disposedValue Then Throw New System.ObjectDisposedException("SkipListEnumerator")
            If Me._CollectionChanged Then Throw New InvalidOperationException("Skip list was modified while an enumeration was taking place.")

            'Can't move forward, I'm nothing.
            If Me._Current Is Nothing Then Return False

            'Move forward.
            Me._Current = Me._Current.NextNode
            ' The move follows level 0, which links every node in key order.
            If Me._Current IsNot Nothing Then
                Return True
            Else
                Return False
            End If

        End Function

#End Region

#Region " IDisposable Support "

        ' To detect redundant calls
        Private disposedValue As Boolean

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    Dim OwnerList As SkipList(Of TKey, TValue) = Me._SkipList
                    ' Unsubscribing lets the list drop its reference to this enumerator.
                    RemoveHandler OwnerList.Collection_ChangedWeak, AddressOf Me.Collection_Changed
                End If
            End If
            ' From here on Current, MoveNext and Reset throw ObjectDisposedException.
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Me.Dispose(True)
        End Sub
        Private _SkipList As SkipList(Of TKey, TValue)
#End Region

    End Class

    ''' <summary>
    ''' A node within skip list.
    ''' </summary>
    ''' <typeparam name="TKey">Key type.</typeparam>
    ''' <typeparam name="TValue">Value type.</typeparam>
    Public Class SkipListNode(Of TKey As IComparable(Of TKey), TValue)

        ''' <summary>
        ''' Gets or sets index of the current level of this node in list. This value is offset to 0 index.
        ''' A level of 0 means there is one layer in this node.
        ''' </summary>
        Public Property Level As Integer

        ''' <summary>
        ''' Gets an array of nodes in each level.
        ''' </summary>
        Friend ReadOnly Property SubNodes() As SkipListSubNode(Of TKey, TValue)()

        ''' <summary>
        ''' Gets or sets whether the node was inserted in the skip list.
        ''' </summary>
        Friend Property IsInserted() As Boolean

        ''' <summary>
        ''' Gets or sets whether this is a skip list header.
        ''' </summary>
        Friend Property IsHeader() As Boolean

        ''' <summary>
        ''' Holds reference to next node.
        ''' </summary>
        Public Property NextNode As SkipListNode(Of TKey, TValue)
            Get
                ' Level 0 links every node, so this gives plain key order.
                Return Me.SubNodes(0).NextNode
            End Get
            Friend Set(value As SkipListNode(Of TKey, TValue))
                Me.SubNodes(0).NextNode = value
            End Set
        End Property

        ''' <summary>
        ''' Holds reference to previous node.
        ''' </summary>
        Public Property PreviousNode As SkipListNode(Of TKey, TValue)
            Get
                ' The first node's predecessor is the header, which is reported as Nothing so
                ' callers never see it.
                If Me.SubNodes(0).PreviousNode.IsHeader Then Return Nothing Else Return Me.SubNodes(0).PreviousNode
            End Get
            Friend Set(value As SkipListNode(Of TKey, TValue))
                Me.SubNodes(0).PreviousNode = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the key.
        ''' </summary>
        Public ReadOnly Property Key As TKey

        ''' <summary>
        ''' Gets the value.
        ''' </summary>
        Public ReadOnly Property Value As TValue

        ''' <summary>
        ''' Creates a new header instance given the highest possible level.
        ''' </summary>
        ''' <param name="MaximumLevel">The maximum possible level of this node.</param>
        Friend Sub New(ByVal MaximumLevel As Integer)

            'Populate layers.
            Me.Level = -1
            ' Slots 0 to MaximumLevel exist from the start. Level -1 means none are in use yet, as
            ' in the header of an empty list.
            ReDim Me.SubNodes(MaximumLevel)
            For LevelIndex As Integer = 0 To MaximumLevel
                Me.SubNodes(LevelIndex) = New SkipListSubNode(Of TKey, TValue)
            Next
        End Sub

        ''' <summary>
        ''' Creates a new node instance given a level.
        ''' </summary>
        ''' <param name="MaximumLevel">The maximum level this node can be at.</param>
        ''' <param name="Key">Key.</param>
        ''' <param name="Value">Value.</param>
        Friend Sub New(ByVal MaximumLevel As Integer, ByVal Key As TKey, ByVal Value As TValue)

            'Populate layers.
            Me.Level = -1
            ReDim Me.SubNodes(MaximumLevel)
            For LevelIndex As Integer = 0 To MaximumLevel
                Me.SubNodes(LevelIndex) = New SkipListSubNode(Of TKey, TValue)
            Next

            'Set key and value.
            Me.Key = Key
            Me.Value = Value
        End Sub
    End Class

    ''' <summary>
    ''' Represents layers that can exist between nodes.
    ''' </summary>
    ''' <typeparam name="TKey">Key type.</typeparam>
    ''' <typeparam name="TValue">Value type.</typeparam>
    Friend Class SkipListSubNode(Of TKey As IComparable(Of TKey), TValue)

        ''' <summary>
        ''' Gets or sets the next node.
        ''' </summary>
        Public Property NextNode As SkipListNode(Of TKey, TValue)

        ''' <summary>
        ''' Gets or sets the previous node.
        ''' </summary>
        Public Property PreviousNode As SkipListNode(Of TKey, TValue)
    End Class

End Namespace
