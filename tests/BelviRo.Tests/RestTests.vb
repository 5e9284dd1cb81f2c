Imports System.Collections.Concurrent
Imports System.Runtime.Loader
Imports BelviRo.Marshal

Public Class RestTests

    <Fact>
    Public Sub ThreadPoolRunsImmediateWorkFirst()
        ' With one worker, the blocker holds the only thread while the later work is queued.
        Using Pool As New ThreadPool(1, 1)
            Dim Gate As New ManualResetEventSlim(False)
            Dim Order As New ConcurrentQueue(Of String)
            Pool.Run(Sub()
                         Gate.Wait()
                         Order.Enqueue("blocker")
                     End Sub)
            ' Waiting until no task is waiting ensures that the blocker has left the queue and is
            ' running, so "normal" becomes the only waiting task.
            Assert.True(Wait.Until(Function() Pool.WaitingTaskCount = 0))
            Pool.Run(Sub() Order.Enqueue("normal"))
            ' The queue holds one task, its length, so TryRun is refused.
            Assert.False(Pool.TryRun(Sub() Order.Enqueue("refused")))
            ' RunImmediately lets this work run while the single worker is still stuck on Gate;
            ' Order reaching 1 before Gate.Set shows that it did.
            Pool.Run(Sub() Order.Enqueue("urgent"), New ThreadPool.RunOptions With {.RunImmediately = True})
            Assert.True(Wait.Until(Function() Order.Count = 1))
            Gate.Set()
            Assert.True(Wait.Until(Function() Order.Count = 3))
            ' Urgent comes first, then the released blocker, then the queued normal task; the
            ' refused task never runs.
            Assert.Equal({"urgent", "blocker", "normal"}, Order)
        End Using
    End Sub

    ''' <summary>
    ''' Records posted callbacks instead of running them, so the test decides when posted work runs.
    ''' </summary>
    Private Class PostingContext
        Inherits SynchronizationContext
        Public Posted As New List(Of SendOrPostCallback)
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            ' The wrapper calls d with the state captured at posting time and ignores the argument
            ' it is later invoked with.
            Posted.Add(Sub(s) d(state))
        End Sub
    End Class

    <Fact>
    Public Sub EventMarshalerRaisesInlineOrThroughTheContext()
        Dim Got As New List(Of String)
        Dim Handler As Action(Of String, Integer) = Sub(s, i) Got.Add($"{s}{i}")
        ' With no context given, the handler runs inline, so "a1" is recorded at once.
        EventMarshaler.Raise(Nothing, Handler, "a", 1)
        Dim Context As New PostingContext
        ' RaiseBegin posts through the context, so "b2" appears only after the test runs the one
        ' posted callback.
        EventMarshaler.RaiseBegin(Context, Handler, "b", 2)
        Assert.Equal({"a1"}, Got)
        Context.Posted.Single()(Nothing)
        Assert.Equal({"a1", "b2"}, Got)
        ' A Nothing handler is accepted and nothing is raised.
        EventMarshaler.Raise(Nothing, Nothing, "nobody")
        Dim ArrayHandler As Action(Of Object()) = Sub(a) Got.Add(a.Length.ToString)
        ' RaiseAsArray passes the arguments as a single array, so the handler records its length,
        ' 3.
        EventMarshaler.RaiseAsArray(Nothing, ArrayHandler, {1, 2, 3})
        Assert.Equal("3", Got.Last)
    End Sub

    <Fact>
    Public Sub SecureRandomStaysInItsRange()
        Using R As New SecureRandom
            ' Next(5, 15) excludes its upper bound: 2000 draws reach 5 and 14 but never 15.
            Dim Ints = Enumerable.Range(0, 2000).Select(Function(i) R.Next(5, 15)).ToArray
            Assert.Equal(5, Ints.Min)
            Assert.Equal(14, Ints.Max)
            ' Each of 0, 1 and 2 comes up about a third of the time, the ends as often as the middle.
            Dim Counts = Enumerable.Range(0, 30000).Select(Function(i) R.Next(3)).GroupBy(Function(v) v).ToDictionary(Function(g) g.Key, Function(g) g.Count)
            ' Each value expects 10000 of the 30000 draws, and the 9000 to 11000 window allows for
            ' chance.
            Assert.All({0, 1, 2}, Sub(v) Assert.InRange(Counts(v), 9000, 11000))
            Dim LongCounts = Enumerable.Range(0, 30000).Select(Function(i) R.Next(3L)).GroupBy(Function(v) v).ToDictionary(Function(g) g.Key, Function(g) g.Count)
            Assert.All({0L, 1L, 2L}, Sub(v) Assert.InRange(LongCounts(v), 9000, 11000))
            ' The long overloads keep the same bounds: -3 is included and 3 is excluded.
            Assert.All(Enumerable.Range(0, 500).Select(Function(i) R.Next(-3L, 3L)), Sub(v) Assert.InRange(v, -3L, 2L))
            Assert.All(Enumerable.Range(0, 500).Select(Function(i) R.NextDouble()), Sub(v) Assert.InRange(v, 0.0, 0.9999999999))
            Dim Doubles = Enumerable.Range(0, 500).Select(Function(i) R.Next(2.0, 2.5)).ToArray
            Assert.All(Doubles, Sub(v) Assert.InRange(v, 2.0, 2.5))
            ' Requiring the largest value to be at least 2.4 checks that the draws spread to the
            ' top of the span, not only that they stay inside it.
            Assert.InRange(Doubles.Max, 2.4, 2.5)
            ' An empty span (3, 3) and a count of 0 are both refused with ArgumentException.
            Assert.Throws(Of ArgumentException)(Function() R.Next(3, 3))
            Assert.Throws(Of ArgumentException)(Function() R.Next(0))
        End Using
    End Sub

    <Fact>
    Public Sub OuiFindsAVendorInTheBuiltTable()
        ' Looks up OUI &HC in the table built into the library; the expected address ends with a
        ' line feed and a country code.
        Dim Cisco = Info.Oui.LookupOrganization(&HC)
        Assert.Equal("Cisco Systems, Inc", Cisco.Name)
        Assert.Contains(vbLf & "US", Cisco.Address)
        Assert.StartsWith("C\Alcala 268", Info.Oui.LookupOrganization(&H1301).Address)
    End Sub

    Private Interface IGreeter
    End Interface
    Private Class Greeter
        Implements IGreeter
    End Class

    <Fact>
    Public Sub DependenciesResolveWhatWasRegistered()
        Dim Found As IGreeter = Nothing
        ' Before registration, TryResolve returns False and Resolve throws
        ' InvalidOperationException.
        Assert.False(Dependencies.TryResolve(Found))
        Assert.Throws(Of InvalidOperationException)(Function() Dependencies.Resolve(Of IGreeter)())
        Dim G As New Greeter
        Dependencies.Register(Of IGreeter)(G)
        ' Resolve returns the very instance that was registered.
        Assert.Same(G, Dependencies.Resolve(Of IGreeter)())
        Assert.True(Dependencies.TryResolve(Found))
        ' Unregistering removes the entry again, so the registration does not carry over into
        ' other tests that use the shared registry.
        Dependencies.Unregister(Of IGreeter)()
        Assert.False(Dependencies.IsRegistered(Of IGreeter)())
    End Sub

    ''' <summary>
    ''' Counts its Dispose calls and then throws, so the test can see whether DisposeAll goes past a
    ''' failure and disposes each item only once.
    ''' </summary>
    Public Class FailingDisposable
        Implements IDisposable
        Public Count As Integer
        Public Sub Dispose() Implements IDisposable.Dispose
            Count += 1
            Throw New InvalidOperationException("a failing Dispose does not stop the others")
        End Sub
    End Class

    <Fact>
    Public Sub DisposablesDisposesAllOnce()
        ' DisposeAll ends the process's registrations for good, so it runs on a private copy of the library.
        Dim Context As New AssemblyLoadContext("disposables", True)
        Try
            ' Loads the library again into the collectible context and finds the Disposables
            ' module there by name; that copy's static state is separate from the one the other
            ' tests use, so its members are called by reflection.
            Dim DisposablesModule = Context.LoadFromAssemblyPath(GetType(Str).Assembly.Location).GetType("BelviRo.Disposables")
            Dim A As New FailingDisposable, B As New FailingDisposable, Late As New FailingDisposable
            DisposablesModule.GetMethod("Register").Invoke(Nothing, {A})
            DisposablesModule.GetMethod("Register").Invoke(Nothing, {B})
            ' A and B are each disposed once, even though both of them throw.
            DisposablesModule.GetMethod("DisposeAll").Invoke(Nothing, Nothing)
            DisposablesModule.GetMethod("Register").Invoke(Nothing, {Late})
            ' Late, registered after the first DisposeAll, is not disposed, and A and B are not
            ' disposed again, so the counts are 1, 1, 0.
            DisposablesModule.GetMethod("DisposeAll").Invoke(Nothing, Nothing)
            Assert.Equal({1, 1, 0}, {A.Count, B.Count, Late.Count})
        Finally
            ' The context is unloaded in Finally, so it is unloaded even when an assert fails.
            Context.Unload()
        End Try
    End Sub

    <Fact>
    Public Sub WeakToStrongNameBinderIgnoresVersions()
        Dim Binder As New WeakToStrongNameBinder(GetType(RestTests).Assembly)
        Assert.Equal(GetType(Str), Binder.BindToType("BelviRo, Version=9.9.9.9, Culture=neutral, PublicKeyToken=null", "BelviRo.Str"))
        ' A binder built without an assembly still binds System.Uri.
        Assert.Equal(GetType(Uri), New WeakToStrongNameBinder().BindToType("System.Private.Uri, Version=1.0.0.0", "System.Uri"))
        ' An unknown assembly yields Nothing rather than an exception.
        Assert.Null(Binder.BindToType("Nowhere, Version=1.0.0.0", "Nowhere.Type"))
    End Sub

End Class
