Namespace OmniStore
''' <summary>
''' Walkthrough that fills a folder-backed store and replays its changes into an empty in-memory
''' store. Results are only read back into locals.
''' </summary>
Public Class Tester

    Dim S1 As Store
    Dim S2 As Store

    Public Sub Main()

        ' Create a new folder to store things in
        Dim d As New IO.DirectoryInfo("C:\_ostore")
        If Not d.Exists Then d.Create()

        ' Create a new store in memory
        S1 = Store.Create(True, True, New NodeStores.JsonNodeStore(d, NodeStores.JsonNodeStore.DamagedNodesOnLoadBehavior.ThrowException, Nothing))

        ' Get the main object
        Dim O1s As IList(Of O1) = Nothing
        Dim O2s As IList(Of O2) = Nothing
        O1s = S1.GetObjects(Of O1)(False)
        ' A non-zero count means an O1 already exists, for example from an earlier run. Only then
        ' are its children read here.
        If O1s.Count > 0 Then
            O2s = S1.GetObjects(Of O2)(O1s(0))
        End If

        ' If we didn't get any, these are persistent items, they will come back as-needed "GetObject"
        Dim O1 As New O1
        O1.Field1 = "Hello"
        O1.Field2 = 47
        ' The persistent O1 is added only when none exists, so repeated runs do not add another.
        If O1s.Count = 0 Then
            S1.AddPersistent(O1, Nothing, Nothing)
            O2s = S1.GetObjects(Of O2)(O1)
        End If

        ' Get just the one
        O1 = S1.GetSingleObject(Of O1)(False)

        ' Add two children
        Dim O2 As New O2
        O2.Field1 = "Child1"
        ' Child1 is persistent and added only when O1 has no O2 children yet. Child2 and Child3
        ' are added on every run.
        If O2s Is Nothing OrElse O2s.Count = 0 Then S1.AddPersistent(O2, O1, Nothing)

        O2 = New O2
        O2.Field1 = "Child2"
        S1.Add(O2, O1)

        O2 = New O2
        O2.Field1 = "Child3"
        S1.Add(O2, O1)

        ' And get the new list
        O2s = S1.GetObjects(Of O2)(O1)

        ' Remove one
        S1.Remove(O2s(2), True, False)

        ' And get the new list
        O2s = S1.GetObjects(Of O2)(O1)

        ' Get changes syncronized to a blank stub
        Dim Changes As Store.StoreChanges
        Changes = S1.GetChanges(S1.CurrentVersion, True)

        ' Create another store that is empty
        S2 = Store.Create(False, False, Nothing)

        ' Check
        O1s = S2.GetObjects(Of O1)(False)
        O2s = S2.GetObjects(Of O2)(True)

        ' Apply changes
        S2.ApplyChanges(Changes)

        ' Check
        O1s = S2.GetObjects(Of O1)(False)
        If O1s.Count > 0 Then O2s = S2.GetObjects(Of O2)(O1s(0))

        ' Remove O1 (which will remove all children)
        O1 = S1.GetSingleObject(Of O1)(False)
        ' This removal reaches S2 only through the second change set applied below.
        S1.Remove(O1, True, False)

        ' Get changes syncronized to a blank stub
        Changes = S1.GetChanges(S1.CurrentVersion, True)

        ' Apply changes
        S2.ApplyChanges(Changes)

        ' Check
        O1s = S2.GetObjects(Of O1)(False)
        O2s = S2.GetObjects(Of O2)(True)

    End Sub

    <Serializable>
    Public Class O1
        Implements IPersistentStorableParent
        Public Field1 As String
        Public Field2 As Integer
        ''' <summary>
        ''' Keeps the event's handler list out of serialized data, so subscribers are neither
        ''' written nor needed on read.
        ''' </summary>
        <NonSerialized>
        Public Event Changed As IStorable.ChangedEventHandler Implements IStorable.Changed
        Public Sub RaiseChanged()
            RaiseEvent Changed(Me)
        End Sub
        Public Function GetPersistentKey() As String Implements IPersistentStorableParent.GetPersistentKey
            ' Every O1 instance reports the same key.
            Return "O1"
        End Function
        ''' <summary>
        ''' MemberwiseClone also copies the event's backing field, so the clone starts with the same
        ''' subscribers.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return Me.MemberwiseClone
        End Function
    End Class

    <Serializable>
    Public Class O2
        Implements IStorable
        Public Field1 As String
        <NonSerialized>
        Public Event Changed As IStorable.ChangedEventHandler Implements IStorable.Changed
        Public Sub RaiseChanged()
            RaiseEvent Changed(Me)
        End Sub
        Public Function Clone() As Object Implements ICloneable.Clone
            Return Me.MemberwiseClone
        End Function
    End Class

End Class
End Namespace
