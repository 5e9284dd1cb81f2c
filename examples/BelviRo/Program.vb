Imports BelviRo.OmniStore
Imports BelviRo.OmniStore.NodeStores

''' <summary>A note kept in the store; a JsonNodeStore writes it to a file.</summary>
Public Class Note
    Implements IStorable
    Public Property Text As String
    Public Property Size As Long
    Public Event Changed As IStorable.ChangedEventHandler Implements IStorable.Changed
    Public Function Clone() As Object Implements ICloneable.Clone
        Return MemberwiseClone()
    End Function
End Class

''' <summary>
''' Creates a store on a JsonNodeStore folder, adds a persistent note, then "restarts" by creating a
''' new store on the same folder and reads the note back.
''' Usage: BelviRo.Example [folder]   (default: a new folder under the temp directory)
''' </summary>
Module Program

    Function Main(Args As String()) As Integer
        Dim Folder As New DirectoryInfo(If(Args.Length > 0, Args(0), Path.Combine(Path.GetTempPath(), "belviro-example-" & Guid.NewGuid.ToString("N"))))
        Folder.Create()
        Console.WriteLine($"Store folder: {Folder.FullName}")

        Dim First = Store.Create(True, False, New JsonNodeStore(Folder))
        Dim Before = First.GetObjects(Of Note)().Count
        Console.WriteLine($"First store loaded {Before} note(s).")
        Dim TheNote As New Note With {.Text = $"Written at {Date.UtcNow:u}", .Size = 1536}
        First.AddPersistent(TheNote)
        Console.WriteLine($"Added persistent note '{TheNote.Text}' ({Str.ToHumanSize(TheNote.Size)}).")

        ' Saving runs on the store's save thread; wait until the file is there.
        Dim Timer = Stopwatch.StartNew
        Do While Folder.GetFiles("*.json").Length <= Before AndAlso Timer.Elapsed.TotalSeconds < 10
            Thread.Sleep(20)
        Loop
        For Each File In Folder.GetFiles("*.json")
            Console.WriteLine($"  file {File.Name} ({Str.ToHumanSize(File.Length)})")
        Next

        Console.WriteLine("Restart: a new store on the same folder.")
        Dim Second = Store.Create(True, False, New JsonNodeStore(Folder))
        Dim Loaded = Second.GetObjects(Of Note)()
        For Each N In Loaded
            Console.WriteLine($"  read back '{N.Text}' ({Str.ToHumanSize(N.Size)}), persistent: {Second.GetPersistencyInfo(N).IsPersistent}")
        Next
        Dim Ok = Loaded.Any(Function(N) N.Text = TheNote.Text)
        Console.WriteLine(If(Ok, "OK: the note came back after the restart.", "FAILED: the note did not come back."))
        Return If(Ok, 0, 1)
    End Function

End Module
