Imports System.IO
Imports BelviRo.Actions

''' <summary>
''' Timing tests pair short sleeps with wider Wait.Until bounds, so a slow machine does not fail
''' them.
''' </summary>
Public Class ActionTests

    <Fact>
    Public Sub RetryBlockRetriesUntilItWorks()
        Dim Tries = 0
        ' The function throws on tries one and two and returns on try three. Because the control
        ' asks for a retry on every failure, the result is "done" after exactly three tries.
        Dim Result = RetryBlock.Run(Function()
                                        Tries += 1
                                        If Tries < 3 Then Throw New IOException("busy")
                                        Return "done"
                                    End Function,
                                    Sub(C As RetryBlock.RetryControl(Of Exception)) C.ShouldRetry = True)
        Assert.Equal("done", Result)
        Assert.Equal(3, Tries)
    End Sub

    <Fact>
    Public Sub RetryBlockGivesUpAsItsControlSays()
        Dim Tries = 0
        ' A control that sets nothing rethrows the first failure.
        Assert.Throws(Of IOException)(Sub() RetryBlock.Run(Sub()
                                                               Tries += 1
                                                               Throw New IOException()
                                                           End Sub, Sub(C As RetryBlock.RetryControl(Of Exception))
                                                                    End Sub))
        Assert.Equal(1, Tries)
        ' The maximum count stops the retries and rethrows.
        Tries = 0
        Assert.Throws(Of IOException)(Sub() RetryBlock.Run(Sub()
                                                               Tries += 1
                                                               Throw New IOException()
                                                           End Sub, 2))
        ' Two allowed retries plus the first attempt make three tries before the exception
        ' escapes.
        Assert.Equal(3, Tries)
        ' ShouldIgnore swallows the failure and returns the default.
        Assert.Equal(0, RetryBlock.Run(Of Integer)(Function() CInt("x"), Sub(C As RetryBlock.RetryControl(Of Exception)) C.ShouldIgnore = True))
        ' Exceptions of another type than the control's pass straight through.
        Tries = 0
        Assert.Throws(Of InvalidOperationException)(Sub() RetryBlock.Run(Of IOException)(Sub()
                                                                                          Tries += 1
                                                                                          Throw New InvalidOperationException()
                                                                                      End Sub, Sub(C) C.ShouldRetry = True))
        ' The single try shows that the control's retry setting never applies to an exception
        ' outside its type.
        Assert.Equal(1, Tries)
    End Sub

    <Fact>
    Public Async Function RetryBlockAsyncPassesRetryInformation() As Task
        Dim Seen As New List(Of Integer)
        ' The async overload hands each attempt its RetryInformation. FailureCount is 0 and
        ' IsRetry is False on the first attempt, and FailureCount is 1 on the retry, which gives
        ' Seen {0, 1}.
        Await RetryBlock.RunAsync(Function(Info As RetryBlock.RetryInformation(Of Exception))
                                      Seen.Add(Info.FailureCount)
                                      If Not Info.IsRetry Then Throw New IOException()
                                      Return Task.CompletedTask
                                  End Function,
                                  Sub(C As RetryBlock.RetryControl(Of Exception))
                                      C.ShouldRetry = True
                                      ' Each retry waits 20 ms first.
                                      C.DelayBeforeRetry = TimeSpan.FromMilliseconds(20)
                                  End Sub)
        Assert.Equal({0, 1}, Seen)
    End Function

    <Fact>
    Public Sub RepeatableActionThrottlesAndCoalesces()
        Dim Runs = 0
        ' The action takes 50 ms and the throttle is 200 ms, so many calls can pile up while one
        ' run is held back.
        Using A As New RepeatableAction(Sub()
                                            Interlocked.Increment(Runs)
                                            Thread.Sleep(50)
                                        End Sub, 200)
            ' The first call runs at once. The ten calls made during the throttle window merge
            ' into one more run, and the 400 ms pause confirms that no third run follows.
            A.CallThrottled()
            Assert.True(Wait.Until(Function() Runs = 1))
            For i = 1 To 10
                A.CallThrottled()
            Next
            Assert.True(Wait.Until(Function() Runs = 2))
            Thread.Sleep(400)
            Assert.Equal(2, Runs)
        End Using
    End Sub

    <Fact>
    Public Sub RepeatableActionDelayedWaitsForTheThrottle()
        Dim Timer = Stopwatch.StartNew, RanAt As Long = -1
        ' Two delayed calls produce one run no sooner than about 150 ms after they are made. The
        ' lower bound of 140 leaves 10 ms for timer slack, and 2000 covers slow machines.
        Using A As New RepeatableAction(Sub() RanAt = Timer.ElapsedMilliseconds, 150)
            A.CallDelayed()
            A.CallDelayed()
            Assert.True(Wait.Until(Function() RanAt >= 0))
            Assert.InRange(RanAt, 140, 2000)
        End Using
    End Sub

    ''' <summary>
    ''' Two keys count as equivalent when their names match; this lets the action merge queued
    ''' parameters.
    ''' </summary>
    Private Class Key
        Implements IEquivalentParameter(Of Key)
        Public Name As String
        Public Function EquivalentParameter(Other As Key) As Boolean Implements IEquivalentParameter(Of Key).EquivalentParameter
            Return Other.Name = Name
        End Function
    End Class

    <Fact>
    Public Sub RepeatableActionOfTCoalescesEquivalentParameters()
        Dim Got As New Concurrent.ConcurrentQueue(Of String)
        Using A As New RepeatableAction(Of Key)(Sub(K) Got.Enqueue(K.Name), 100)
            ' Neighbouring equivalent keys merge: a,a becomes a and b,b becomes b. The last a is
            ' not merged with the first, so the expected result is a, b, a.
            For Each N In {"a", "a", "b", "b", "a"}
                A.CallDelayed(New Key With {.Name = N})
            Next
            Assert.True(Wait.Until(Function() Got.Count >= 3))
            ' The pause makes sure no fourth call arrives late.
            Thread.Sleep(300)
            Assert.Equal({"a", "b", "a"}, Got.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub DelayedActionRunsOnceAfterQuietGap()
        Dim Runs = 0
        Dim A As New DelayedAction(100, 1000)
        Dim Work As Action = Sub() Interlocked.Increment(Runs)
        ' Calls 20 ms apart keep the action inside the 100 ms quiet gap, so nothing has run by the
        ' end of the loop. It then runs exactly once.
        For i = 1 To 5
            A.CallSoon(Work)
            Thread.Sleep(20)
        Next
        Assert.Equal(0, Runs)
        Assert.True(Wait.Until(Function() Runs = 1))
        Thread.Sleep(300)
        Assert.Equal(1, Runs)
        A.CallSoon(Work)
        ' CancelAll drops the pending call before its gap ends, so Runs stays at 1.
        A.CancelAll()
        Thread.Sleep(300)
        Assert.Equal(1, Runs)
        A.Dispose()
    End Sub

    <Fact>
    Public Sub DelayedActionRunsAgainAfterCancelAllDuringARun()
        Dim Runs = 0
        Dim Started As New ManualResetEventSlim
        Dim A As New DelayedAction(100, 1000)
        Dim Slow As Action = Sub()
                                 Started.Set()
                                 Thread.Sleep(300)
                                 Interlocked.Increment(Runs)
                             End Sub
        ' This first call is cancelled before it can start.
        A.CallSoon(Slow)
        A.CancelAll()
        Thread.Sleep(200)
        A.CallSoon(Slow)
        Assert.True(Started.Wait(5000))
        ' Slow increments Runs only after its 300 ms sleep, yet the count is expected to be 1
        ' right after CancelAll. The test therefore expects CancelAll to wait for a run already in
        ' progress.
        A.CancelAll()
        Assert.Equal(1, Runs)
        ' A new call after cancelling runs normally.
        A.CallSoon(Slow)
        Assert.True(Wait.Until(Function() Runs = 2))
        A.Dispose()
    End Sub

End Class
