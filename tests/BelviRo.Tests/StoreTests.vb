Imports System.IO
Imports BelviRo.OmniStore
Imports BelviRo.OmniStore.NodeStores

Public Class StoreTests

    <Fact>
    Public Sub AddQueryParentChildRemove()
        Dim S = Store.Create(True, False)
        Dim F As New Folder("a"), N1 As New Note("one"), N2 As New Note("two")
        S.Add(F)
        S.Add(N1, F)
        S.Add(N2)
        Assert.Equal(2, S.GetObjects(Of Note)(True).Count)
        Assert.Single(S.GetObjects(Of Note)(False))
        Assert.Same(N1, S.GetFirstObject(Of Note)(F))
        Assert.Same(F, S.GetParent(N1))
        Assert.Same(N1, S.GetObjectById(S.GetObjectId(N1)))
        Assert.True(S.Remove(F))
        Assert.False(S.IsInStore(N1))
        Assert.True(S.IsInStore(N2))
    End Sub

    <Fact>
    Public Sub PersistentItemsComeBackInANewStore()
        Dim Dir = Directory.CreateTempSubdirectory("belviro")
        Try
            Dim S1 = Store.Create(True, False, New JsonNodeStore(Dir))
            Dim F As New Folder("docs")
            S1.AddPersistent(F)
            S1.AddPersistent(New Note("kept"), F)
            Assert.True(Wait.Until(Function() Dir.GetFiles.Length = 2))

            Dim S2 = Store.Create(True, False, New JsonNodeStore(Dir))
            Dim F2 = S2.GetSingleObject(Of Folder)()
            Assert.Equal("docs", F2.Name)
            Assert.Equal("kept", S2.GetSingleObject(Of Note)(F2).Text)
            Assert.True(S2.GetPersistencyInfo(F2).IsPersistent)
        Finally
            Dir.Delete(True)
        End Try
    End Sub

End Class
