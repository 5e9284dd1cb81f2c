Option Explicit On
Option Strict On
Option Infer Off
Imports BelviRo.Extensions

''' <summary>
''' Class to provide a thread pool.
''' </summary>
''' <remarks></remarks>
Public Class ThreadPool
    Implements IDisposable

#Region "Types"

    ''' <summary>
    ''' Runtime options to apply when the task is given to the thread pool.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class RunOptions
        ''' <summary>
        ''' Should this run immediately in the first available thread even if it breaks the top of the queue.
        ''' </summary>
        ''' <remarks></remarks>
        Public RunImmediately As Boolean

        ''' <summary>
        ''' Should this run immediately in the first available thread there is no more tasks to run at the time the this task
        ''' is given to the pool.
        ''' </summary>
        ''' <remarks>
        ''' 20150830: Decided not to implement MinimizeThreadUsage into this as it would ruin the nature of this option by
        ''' waiting to start a new thread until it could be guaranteed the current QUEUE was empty - not just matching
        ''' the number of running threads. As such the next queued job would run and then the previous response is
        ''' moot and the a new thread would likely be created by this property. No true way to add this option
        ''' without adding re-batching options upon thread completions.
        ''' </remarks>
        Public RunImmediatelyAfterLastTask As Boolean
    End Class

    ''' <summary>
    ''' A single run task going to the pool
    ''' </summary>
    ''' <remarks></remarks>
    Private Class ToRun
        ''' <summary>
        ''' The action to perform
        ''' </summary>
        ''' <remarks></remarks>
        Public Task As Action(Of Object)
        ''' <summary>
        ''' The parameter to pass to the Action
        ''' </summary>
        ''' <remarks></remarks>
        Public Parameter As Object
        ''' <summary>
        ''' The options on how to handle the task.
        ''' </summary>
        ''' <remarks></remarks>
        Public Options As RunOptions
        ''' <summary>
        ''' Do not use an "Immediate" method. Instead wait until a normal running queue is available.
        ''' </summary>
        ''' <remarks></remarks>
        Public ShouldWait As Boolean
        ''' <summary>
        ''' On run, this will record which thread this was reserved to run on.
        ''' </summary>
        ''' <remarks></remarks>
        Public RunningThreadInfo As ThreadInfo
        ''' <summary>
        ''' Should this run immediate in reaction to a task just completing. i.e. when "MinimizeThreadUsage" is 
        ''' ShouldRunImmediatelyAfterLastTask
        ''' </summary>
        ''' <remarks></remarks>
        Public RunNextImmediately As Boolean
        ''' <summary>
        ''' On run, this will mark that the thread was boosted when the task was assigned to it through 'RunningThreadInfo'
        ''' </summary>
        ''' <remarks></remarks>
        Public BoostedThread As Boolean
    End Class

    ''' <summary>
    ''' Information about a running thread for this pool
    ''' </summary>
    ''' <remarks></remarks>
    Private Class ThreadInfo
        Implements IDisposable

        ''' <summary>
        ''' The actual thread object
        ''' </summary>
        ''' <remarks></remarks>
        Public Thread As Threading.Thread
        ''' <summary>
        ''' The thread is idle. Wait to be released from the Wait to get new information.
        ''' </summary>
        ''' <remarks></remarks>
        Public WaitSemaphore As Threading.SemaphoreSlim

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.WaitSemaphore?.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' Potential runtime errors
    ''' </summary>
    ''' <remarks></remarks>
    Public Delegate Sub ErrorOccurredEventHandler(ByVal Parameter As Object, ByVal Exception As Exception)

    ''' <summary>
    ''' SmoothThreadCreation makes thread creation and retirement follow a moving average of running
    ''' plus waiting tasks rather than the instant count.
    ''' </summary>
    Public Enum MinimizeThreadUsageTypes
        No
        SmoothThreadCreation
    End Enum

    ''' <summary>
    ''' Dim fields in a Structure are Public.
    ''' </summary>
    Public Structure PoolStatistics
        ''' <summary>
        ''' Total number of running tasks in threads. Not waiting tasks.
        ''' </summary>
        ''' <remarks></remarks>
        Dim RunningTasks As Integer
        ''' <summary>
        ''' Total number of waiting tasks. NOT running tasks.
        ''' </summary>
        ''' <remarks></remarks>
        Dim WaitingTasks As Integer
        ''' <summary>
        ''' Total number of live threads actively waiting dequeue tasks OR running tasks.
        ''' </summary>
        ''' <remarks></remarks>
        Dim ActiveThreadCount As Integer

        ''' <summary>
        ''' The total maximum concurrent threads running at this "snapshot"
        ''' </summary>
        ''' <remarks></remarks>
        Dim MaximumThreadCount As Integer

    End Structure

#End Region

#Region "Variables"

    ''' <summary>
    ''' Current number of ADDITIONAL threads "created" to run on a ShouldRunImmediately task. 
    ''' i.e. 0 means that there are only the base threads, running or not.
    ''' </summary>
    ''' <remarks></remarks>
    Private ThreadBoostCount As Integer

#End Region

#Region "Properties"

    ''' <summary>
    ''' Get or set the maximum number of threads to run at once.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MaximumNumberOfThreads As Integer
        Get
            Return MaximumNumberOfThreadsValue
        End Get
        Set(ByVal Value As Integer)
            SetMaximumNumberOfThreads(Value)
        End Set
    End Property
    Private MaximumNumberOfThreadsValue As Integer

    ''' <summary>
    ''' Get the maximum number of items that can be in queue at once
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaximumQueueLength As Integer
        Get
            Return MaximumQueueLengthValue
        End Get
    End Property
    Private ReadOnly MaximumQueueLengthValue As Integer

    ''' <summary>
    ''' Get the maximum amount of time to wait for a thread
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MaximumWaitTimeForQueue As TimeSpan
        Get
            Return MaximumWaitTimeForQueueValue
        End Get
    End Property
    Private ReadOnly MaximumWaitTimeForQueueValue As TimeSpan

    Public Property WaitForThreadsToExitOnDispose As Boolean

    Public Property MinimizeThreadUsage As MinimizeThreadUsageTypes = MinimizeThreadUsageTypes.No

    Public Property SmoothThreadCreationInterval As TimeSpan = TimeSpan.FromSeconds(1)

    ''' <summary>
    ''' The amount of time a thread can be idle before closing to minimize computer resource usage.
    ''' Set to very high value to CreateThread when a new thread is needed and allow idle threads
    ''' to just wait indefinitely.
    ''' Default = 1 minute
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property ThreadIdleTime As TimeSpan
        Get
            Return TimeSpan.FromMilliseconds(Me._ThreadIdleTimeMS)
        End Get
        Set(ByVal value As TimeSpan)
            ' CInt throws OverflowException above Integer.MaxValue milliseconds, which is about
            ' 24.8 days. A value of -1 ms makes the idle wait infinite, and other negative values
            ' make the wait throw.
            Me._ThreadIdleTimeMS = CInt(value.TotalMilliseconds)
        End Set
    End Property
    Private _ThreadIdleTimeMS As Integer = 60000

    Public ReadOnly Property Priority As Threading.ThreadPriority
        Get
            Return Me._Priority
        End Get
    End Property
    Private ReadOnly _Priority As Threading.ThreadPriority

    Public ReadOnly Property CurrentPoolStatistics As PoolStatistics
        Get
            SyncLock Me._Lock
                ' All four counts are read under one lock so the snapshot is consistent.
                Return New PoolStatistics With {.ActiveThreadCount = Me._Threads.Count, .MaximumThreadCount = Me.MaximumNumberOfThreads,
                                                .RunningTasks = Me._RunningTaskCount, .WaitingTasks = Me._WaitingTasks.Count}
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property WaitingTaskCount As Integer
        Get
            SyncLock Me._Lock
                Return Me._WaitingTasks.Count
            End SyncLock
        End Get
    End Property

#End Region

#Region "Events"

    ''' <summary>
    ''' If an error happens in the running thread. It will not affect the general running of this object. Without 
    ''' a specified input action then this can usually be ignored.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ErrorOccurred As ErrorOccurredEventHandler

#End Region

#Region "Constructor"

    Public Sub New(ByVal TheMaximumNumberOfThreads As Integer, ByVal TheMaximumQueueLength As Integer,
                   Optional TheMaximumWaitTimeForQueue As TimeSpan? = Nothing,
                   Optional ThePriority As Threading.ThreadPriority = Threading.ThreadPriority.Normal)
        If TheMaximumNumberOfThreads < 1 Then Throw New ArgumentException("Thread count must be >= 1")
        If TheMaximumQueueLength < 1 Then Throw New ArgumentException("Maximum queue length must be >= 1")

        ' The default wait for a full queue is one second.
        If Not TheMaximumWaitTimeForQueue.HasValue Then TheMaximumWaitTimeForQueue = TimeSpan.FromSeconds(1)

        Me.MaximumNumberOfThreadsValue = TheMaximumNumberOfThreads
        Me.MaximumQueueLengthValue = TheMaximumQueueLength
        Me.MaximumWaitTimeForQueueValue = TheMaximumWaitTimeForQueue.Value

        Me._Priority = ThePriority

        Disposables.Register(Me)
    End Sub

#End Region

#Region "Running"

    ''' <summary>
    ''' Add a new action to "Run" when possible. If the queue is full then this will block for a maximum of "MaximumWaitTimeForQueue"
    ''' </summary>
    ''' <param name="TheAction"></param>
    ''' <remarks></remarks>
    Public Sub Run(ByVal TheAction As Action, Optional TheRunOptions As RunOptions = Nothing)
        If TheRunOptions Is Nothing Then TheRunOptions = New RunOptions

        ' The wrapper ignores its argument, so ErrorOccurred receives Nothing as the parameter for
        ' these tasks.
        Run(New ToRun With {.Task = Sub(O As Object) TheAction(), .Options = TheRunOptions, .ShouldWait = True})
    End Sub

    ''' <summary>
    ''' Add a new action to "Run" when possible. If the queue is full then this will block for a maximum of "MaximumWaitTimeForQueue"
    ''' </summary>
    ''' <param name="TheAction"></param>
    ''' <param name="TheParameter"></param>
    ''' <remarks></remarks>
    Public Sub Run(ByVal TheAction As Action(Of Object), ByVal TheParameter As Object, Optional TheRunOptions As RunOptions = Nothing)
        If TheRunOptions Is Nothing Then TheRunOptions = New RunOptions

        Run(New ToRun With {.Task = TheAction, .Parameter = TheParameter, .Options = TheRunOptions, .ShouldWait = True})
    End Sub

    ''' <summary>
    ''' Try to run the passed action if possible. If the queue is full and the maximum number of threads has already been
    ''' reached then this method immediately returns FALSE and the task is not run.
    ''' </summary>
    ''' <param name="TheAction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryRun(ByVal TheAction As Action, Optional TheRunOptions As RunOptions = Nothing) As Boolean
        If TheRunOptions Is Nothing Then TheRunOptions = New RunOptions

        Return Run(New ToRun With {.Task = Sub(O As Object) TheAction(), .Options = TheRunOptions, .ShouldWait = False})
    End Function

    ''' <summary>
    ''' Try to run the passed action if possible. If the queue is full and the maximum number of threads has already been
    ''' reached then this method immediately returns FALSE and the task is not run.
    ''' </summary>
    ''' <param name="TheAction"></param>
    ''' <param name="TheParameter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function TryRun(ByVal TheAction As Action(Of Object), ByVal TheParameter As Object, Optional TheRunOptions As RunOptions = Nothing) As Boolean
        If TheRunOptions Is Nothing Then TheRunOptions = New RunOptions

        Return Run(New ToRun With {.Task = TheAction, .Parameter = TheParameter, .Options = TheRunOptions, .ShouldWait = False})
    End Function

#Region "Core Workings"

    ''' <summary>
    ''' The total minimized SEQUENTIAL number of running+waiting tasks needed to run at once to achieve the maximum possible 
    ''' nimber of active threads but to minimize thread creation when needed. i.e. how many more threads can be ADDED 
    ''' before the maximum number of threads are hit. This is NOT the current number of running threads.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetRunningWaitingTaskCountInLock() As Integer
        Dim RunningWaitingTaskInt As Integer

        If Me.MinimizeThreadUsage = MinimizeThreadUsageTypes.No Then
            RunningWaitingTaskInt = Me._RunningTaskCount + Me._WaitingTasks.Count
        Else
            Dim CurrentTimeStamp As Int64 = Stopwatch.GetTimestamp
            ' Elapsed seconds since the last update; timestamps 50 ms apart give 0.05.
            Dim DeltaS As Double = CDbl(CurrentTimeStamp - Me._RunningWaitingTasksEmaLastTS) / Stopwatch.Frequency

            ' The average is updated at most every 10 ms, so rapid calls do not feed it near-zero
            ' intervals.
            If DeltaS >= RunningWaitingTasksEmaMinimumComputeS Then
                Me._RunningWaitingTasksAvg.ExponentialMovingAverageTimeIntervalUpdate(Me._RunningTaskCount + Me._WaitingTasks.Count,
                                                                                      TimeSpan.FromSeconds(DeltaS), Me.SmoothThreadCreationInterval)
                Me._RunningWaitingTasksEmaLastTS = CurrentTimeStamp
            End If

            ' CInt rounds to the nearest integer, with halves going to the even value, so an
            ' average of 2.5 gives 2.
            RunningWaitingTaskInt = CInt(Me._RunningWaitingTasksAvg)
        End If

        ' Demand is never reported below 1, so an empty pool can still create its first thread.
        If RunningWaitingTaskInt < 1 Then Return 1

        Return RunningWaitingTaskInt
    End Function
    Private Const RunningWaitingTasksEmaMinimumComputeS As Double = 0.01
    Private _RunningWaitingTasksEmaLastTS As Int64 = Stopwatch.GetTimestamp
    Private _RunningWaitingTasksAvg As Double = 0

    Private Function Run(ByVal TheToRun As ToRun) As Boolean
        Dim WaitForQueue As Boolean = False

        SyncLock Me._Lock
            ' After Dispose, every submission is refused; the Run overloads discard the False.
            If Me._ExitThreads Then Return False

            'Check to see if queue is maxed
            If Me._WaitingTasks.Count >= Me.MaximumQueueLengthValue Then
                ' Even when the queue is full the task is still enqueued below. Only the
                ' caller blocks afterwards, and Run returns True even if the wait times out. Only
                ' TryRun refuses the task.
                If TheToRun.ShouldWait = True Then
                    WaitForQueue = True
                Else
                    Return False
                End If
            End If

            'If run me ASAP then add to top of queue for the ALL threads to see.
            If TheToRun.Options.RunImmediately = True Then
                Me._WaitingTasks.AddFirst(TheToRun)
            ElseIf TheToRun.Options.RunImmediatelyAfterLastTask = True Then
                'Check if the current task is also ON for 'RunImmediatelyAfterLastTask'. If not delete that property and
                'make it just 'ShouldRunImmediately' since there is nothing to wait for.
                If Me._WaitingTasks.Count > 0 Then
                    'Add to last so it is the next task. Also mark the last one in the queue that it has a waiting task behind it so it
                    'will "RunImmediateAfterLastTask".
                    Me._WaitingTasks.Last.Value.RunNextImmediately = True
                    ' The task is not started now. When the task ahead of it is dequeued, its
                    ' RunNextImmediately flag spawns an extra thread, and the thread that runs
                    ' this task exits afterwards because of BoostedThread.
                    TheToRun.BoostedThread = True
                    Me._WaitingTasks.AddLast(TheToRun)
                Else
                    'If no tasks waiting to run before this then delete the property and just make it run immediately.
                    TheToRun.Options.RunImmediatelyAfterLastTask = False
                    TheToRun.Options.RunImmediately = True

                    Me._WaitingTasks.AddFirst(TheToRun)
                End If
            Else
                Me._WaitingTasks.AddLast(TheToRun)
            End If

            'Start a new immediate thread for this runnable to try to assign to it. This is literally just a quick way to look
            'ahead and "Boost" the thread. This is not an actual separate thread that appears in the running count.
            If TheToRun.Options.RunImmediately Then
                Me.ThreadBoostCount += 1

                TheToRun.BoostedThread = True

                Dim NewThread As New System.Threading.Thread(AddressOf ThreadLoop)
                NewThread.IsBackground = True
                NewThread.Priority = Me.Priority

                ' An initial count of 1 lets the new thread's first Wait return at once, so it
                ' goes straight to the queue.
                Dim NewSemaphore As New Threading.SemaphoreSlim(1)

                Dim NewThreadInfo As New ThreadInfo With {.Thread = NewThread, .WaitSemaphore = NewSemaphore}

                'Add this new thread info to the list of known threads and start it ASAP.
                Me._Threads.Add(NewThreadInfo)
                NewThread.Start(NewThreadInfo)
            Else
                ' A thread is created only while threads are fewer than demand (running plus
                ' waiting, or its smoothed value) and below the maximum. For example, 2 threads
                ' with 1 running and 2 waiting gives demand 3, so a third thread starts. Otherwise
                ' an existing thread is woken.
                If Me._Threads.Count < Me.GetRunningWaitingTaskCountInLock AndAlso Me._Threads.Count < Me.MaximumNumberOfThreads Then
                    Dim NewThread As New System.Threading.Thread(AddressOf ThreadLoop)
                    NewThread.IsBackground = True
                    NewThread.Priority = Me.Priority

                    Dim NewSemaphore As New Threading.SemaphoreSlim(1)

                    Dim NewThreadInfo As New ThreadInfo With {.Thread = NewThread, .WaitSemaphore = NewSemaphore}

                    Me._Threads.Add(NewThreadInfo)

                    NewThread.Start(NewThreadInfo)
                Else
                    Me.WaitSemaphoreReleaseInLock()
                End If
            End If

            ' The counter is raised inside the lock so dequeuing threads know to signal
            ' _DequeueEvent.
            If WaitForQueue = True Then
                Me._WaitingForQueueCount += 1
            End If
        End SyncLock

        If WaitForQueue = True Then
            Dim MaxWaitTimer As Stopwatch = Stopwatch.StartNew
            Do Until MaxWaitTimer.Elapsed >= Me.MaximumWaitTimeForQueueValue
                ' The event is AutoReset, so one Set wakes only one waiter. The 10 ms timeout
                ' makes the other waiters poll.
                Me._DequeueEvent.WaitOne(10)

                SyncLock Me._Lock
                    ' The caller leaves once the queue is back within MaximumQueueLength. Its task
                    ' was already queued.
                    If Me._WaitingTasks.Count <= Me.MaximumQueueLength Then
                        Me._WaitingForQueueCount -= 1
                        Exit Do
                    End If
                End SyncLock
            Loop
        End If

        Return True
    End Function

    ''' <summary>
    ''' If possible this will "pop" the first SemaphoreSlim off of the waiting list and "release" it WITHOUT disposing of it.
    ''' This MUST be done within a SyncLock.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WaitSemaphoreReleaseInLock()
        ' The semaphore is only released, not disposed, because its thread keeps using it.
        If Me._WaitingThreadSemaphores.Count > 0 Then
            Dim NodeToRelease As LinkedListNode(Of Threading.SemaphoreSlim) = Me._WaitingThreadSemaphores.First

            Me._WaitingThreadSemaphores.Remove(NodeToRelease)
            NodeToRelease.Value.Release()
        Else
            If Me._Threads.Count = 0 Then Throw New InvalidOperationException("Cannot release thread semaphore when no threads available.")

            'this will increase the PROBABILITY of randomly selecting the idle threads that are READY immedately for
            'executing new tasks.
            If Me._Threads(Me._Rand.Next(Me._Threads.Count)).WaitSemaphore.CurrentCount < (Me.MaximumNumberOfThreads * 2) Then
                ' With no thread parked, a permit is added to a random thread's semaphore. A busy
                ' thread collects it later, and its next Wait returns immediately so it rechecks
                ' the queue.
                Me._Threads(Me._Rand.Next(Me._Threads.Count)).WaitSemaphore.Release()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Release ALL EXISTING semaphores NOW.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WaitSemaphoreReleaseAllInLock()
        For Each CurrentThreadInfo As ThreadInfo In Me._Threads
            CurrentThreadInfo.WaitSemaphore.Release()
        Next
    End Sub

#End Region

    Private Sub ThreadLoop(ByVal State As Object)
        Dim RunningThread As ThreadInfo = CType(State, ThreadInfo)
        ' The node is created once per thread so it can be added to and removed from
        ' _WaitingThreadSemaphores directly, and its List property shows whether it is currently
        ' parked.
        Dim MyWaitSemaphoreNode As New LinkedListNode(Of Threading.SemaphoreSlim)(RunningThread.WaitSemaphore)

        Do
            'Check if the semaphore is open and this thread is available to pick up a task. If there are no open
            'tasks and this thread has been idle for too long then close it out and EXIT the loop (AKA thread).
            If RunningThread.WaitSemaphore.Wait(Me._ThreadIdleTimeMS) = False Then
                SyncLock Me._Lock
                    If Me._WaitingTasks.Count = 0 Then
                        ' The node may already have been taken off the list by
                        ' WaitSemaphoreReleaseInLock, so membership is checked through List first.
                        If MyWaitSemaphoreNode.List IsNot Nothing Then
                            Me._WaitingThreadSemaphores.Remove(MyWaitSemaphoreNode)
                        End If
                        RunningThread.Dispose()
                        Me._Threads.Remove(RunningThread)

                        Exit Do
                    End If
                End SyncLock
            End If

            SyncLock Me._Lock
                'remove the internal semaphore if we get released by something else
                If MyWaitSemaphoreNode.List IsNot Nothing Then
                    Me._WaitingThreadSemaphores.Remove(MyWaitSemaphoreNode)
                End If

                'End the thread if being destroyed
                If Me._ExitThreads = True Then
                    RunningThread.Dispose()
                    Me._Threads.Remove(RunningThread)

                    Exit Do
                End If
            End SyncLock

            Dim RunningToRun As ToRun
            Do
                SyncLock Me._Lock
                    ' Once the pool is exiting, queued tasks are left unrun; only a task already
                    ' running finishes.
                    If Me._ExitThreads = True Then
                        RunningThread.Dispose()
                        Me._Threads.Remove(RunningThread)
                        Exit Sub
                    End If

                    'Check to see if the current number of threads EXCEED the number needed including any work
                    'thread BOOSTing. If so dispose of this thread.
                    If Me._Threads.Count > Me.MaximumNumberOfThreads + Me.ThreadBoostCount Then
                        RunningThread.Dispose()
                        Me._Threads.Remove(RunningThread)
                        Exit Sub
                    End If

                    'Get and start the task to run
                    If Me._WaitingTasks.Count > 0 Then
                        ' RunImmediately tasks were added at the front, so they are taken ahead of
                        ' earlier normal tasks.
                        RunningToRun = Me._WaitingTasks.First.Value
                        Me._WaitingTasks.RemoveFirst()
                        Me._RunningTasks.Add(RunningToRun)

                        'Tell a new thread waiting to dequeue to start
                        If Me._WaitingForQueueCount > 0 Then Me._DequeueEvent.Set()

                        Me._RunningTaskCount += 1

                        If RunningToRun.RunNextImmediately = True Then
                            Me.ThreadBoostCount += 1

                            Dim NewThread As New System.Threading.Thread(AddressOf ThreadLoop)
                            NewThread.IsBackground = True
                            NewThread.Priority = Me.Priority

                            Dim NewSemaphore As New Threading.SemaphoreSlim(1)

                            Dim NewThreadInfo As New ThreadInfo With {.Thread = NewThread, .WaitSemaphore = NewSemaphore}

                            'Add this new thread info to the list of known threads and start it ASAP.
                            Me._Threads.Add(NewThreadInfo)
                            NewThread.Start(NewThreadInfo)
                        End If
                    Else
                        'If there are still threads available AND the minimal required semaphores for FUTURE tasks have NOT been reached then
                        'add this current "available' thread to the sempahore wait queu so it can be re-locked until new
                        'tasks CAN be run in it again.

                        'NOTE: if IdleThread is 0 then the semaphore won't actually "shutdown" and again if the running+waiting > total threads
                        'the semaphor CANNOT "release" a new wait if the limit is reached.
                        Exit Do
                    End If
                End SyncLock

                'Actual run time.
                Try
                    Try

                        SyncLock Me._Lock
                            ' This is set under the lock because other code reads
                            ' RunningThreadInfo under the same lock.
                            RunningToRun.RunningThreadInfo = RunningThread
                        End SyncLock

                        RunningToRun.Task.Invoke(RunningToRun.Parameter)
                    Catch ex As Exception
                        'Synclock again to enable access if the below error ALREADY can use this link "running task". As such
                        'this has to happen AFTER END of Synclock of the try/catch
                        SyncLock Me._Lock
                            RunningToRun.RunningThreadInfo = Nothing
                        End SyncLock

                        RaiseEvent ErrorOccurred(RunningToRun.Parameter, ex)
                    Finally
                        SyncLock Me._Lock
                            RunningToRun.RunningThreadInfo = Nothing
                            Me._RunningTasks.Remove(RunningToRun)
                            Me._RunningTaskCount -= 1
                        End SyncLock
                    End Try
                Catch
                    SyncLock Me._Lock
                        RunningThread.Dispose()
                        Me._Threads.Remove(RunningThread)
                        Dim NewThread As New System.Threading.Thread(AddressOf ThreadLoop)
                        NewThread.IsBackground = True
                        NewThread.Priority = Me.Priority

                        Dim NewSemaphore As New Threading.SemaphoreSlim(1)

                        Dim NewThreadInfo As New ThreadInfo With {.Thread = NewThread, .WaitSemaphore = NewSemaphore}

                        'Add this new thread info to the list of known threads and start it ASAP.
                        Me._Threads.Add(NewThreadInfo)
                        NewThread.Start(NewThreadInfo)
                    End SyncLock

                    Exit Sub
                Finally
                    ' This Finally also runs after the Exit Sub in the Catch above. A boosted task
                    ' always gives back its boost count and retires the thread that ran it.
                    If RunningToRun.BoostedThread = True Then
                        SyncLock Me._Lock
                            Me.ThreadBoostCount -= 1

                            RunningThread.Dispose()
                            Me._Threads.Remove(RunningThread)
                        End SyncLock
                    End If
                End Try

                ' A boosted thread runs exactly one task and then ends.
                If RunningToRun.BoostedThread = True Then
                    Exit Sub
                End If
            Loop

            SyncLock Me._Lock
                ' AndAlso binds tighter than OrElse, so a thread retires when the pool is exiting,
                ' or when smoothing is on and threads exceed smoothed demand plus one. For
                ' example, demand 2 with 4 threads retires this one. The release-all then wakes
                ' every thread so each rechecks the queue and this same rule.
                If Me._ExitThreads = True OrElse Me.MinimizeThreadUsage = MinimizeThreadUsageTypes.SmoothThreadCreation AndAlso Me._Threads.Count > Me.GetRunningWaitingTaskCountInLock + 1 Then
                    RunningThread.Dispose()
                    Me._Threads.Remove(RunningThread)
                    Me.WaitSemaphoreReleaseAllInLock()
                    Exit Do
                End If

                ' Idle semaphores are pushed to the front and released from the front, so the most
                ' recently idle thread is woken first. Threads further back are left to reach
                ' their idle timeout.
                Me._WaitingThreadSemaphores.AddFirst(MyWaitSemaphoreNode)
            End SyncLock
        Loop
    End Sub

    Private Sub SetMaximumNumberOfThreads(ByVal value As Integer)
        'Get a list of the current running tasks so that they can be redistributed according to priority
        Dim TasksToReplace As New Queue(Of ToRun)

        SyncLock Me._Lock
            ' Exit Sub inside SyncLock still releases the lock.
            If value = Me.MaximumNumberOfThreads Then Exit Sub

            'If the maximum is increasing then take the waiting tasks out of the queue and push them back in
            'outside of the SyncLock block so they may start on new threads.
            If value > Me.MaximumNumberOfThreads Then
                ' On an increase every waiting task is resubmitted through Run in the same order,
                ' so each one can start a new thread. A decrease moves nothing, and extra threads
                ' retire on their own.
                Do While Me._WaitingTasks.Count > 0
                    TasksToReplace.Enqueue(Me._WaitingTasks.First.Value)
                    Me._WaitingTasks.RemoveFirst()
                Loop
            End If

            Me.MaximumNumberOfThreadsValue = value
        End SyncLock

        'Put threads from queue back IN if possible
        Do Until TasksToReplace.Count = 0
            ' If the pool is disposed before this point, Run returns False and these tasks are
            ' dropped.
            Me.Run(TasksToReplace.Dequeue)
        Loop
    End Sub

    ''' <summary>
    ''' Stop watching for work either immediately or to empty the queue and purge the watcher after.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Me.disposedValue Then Exit Sub

        Dim [Handles] As Threading.Thread()
        SyncLock Me._Lock
            'Mark all waiting for semaphores to release so we can just shut down the entire pool
            Me._ExitThreads = True

            ' Every semaphore is released so parked threads wake, see _ExitThreads and leave.
            Me.WaitSemaphoreReleaseAllInLock()

            ' The snapshot is taken inside the lock because threads remove themselves from
            ' _Threads as they exit.
            [Handles] = (From TI As ThreadInfo In Me._Threads Select TI.Thread).ToArray
        End SyncLock

        If Me.WaitForThreadsToExitOnDispose = True Then
            For Each CurrentThread As Threading.Thread In [Handles]
                ' Each join waits up to 30 seconds, so the worst case is 30 seconds times the
                ' thread count.
                CurrentThread.Join(30000)
            Next
        End If

        Me.disposedValue = True
    End Sub

#End Region

#Region "Variables"

    ''' <summary>
    ''' All running threads monitoring the below queue list
    ''' </summary>
    ''' <remarks></remarks>
    Private _WaitingTasks As New LinkedList(Of ToRun)
    Private _RunningTasks As New List(Of ToRun)
    ''' <summary>
    ''' A lock object to make sure only one thread at a time is acting on the system.
    ''' </summary>
    ''' <remarks></remarks>
    Private _Lock As New Object
    ''' <summary>
    ''' A reset event that handles status indicators.
    ''' </summary>
    ''' <remarks></remarks>
    Private _DequeueEvent As New Threading.EventWaitHandle(False, Threading.EventResetMode.AutoReset)
    ''' <summary>
    ''' Actual running threads
    ''' </summary>
    ''' <remarks></remarks>
    Private _Threads As New List(Of ThreadInfo)
    ''' <summary>
    ''' Current running and "boosted" threads
    ''' </summary>
    ''' <remarks></remarks>
    Private _RunningTaskCount As Integer
    ''' <summary>
    ''' The thread group requested to "TERMINATE" now.
    ''' </summary>
    ''' <remarks></remarks>
    Private _ExitThreads As Boolean
    ''' <summary>
    ''' Number of tasks waiting for "Queue To Not Be Full"
    ''' </summary>
    ''' <remarks></remarks>
    Private _WaitingForQueueCount As Integer = 0
    ''' <summary>
    ''' Semaphores that are waiting to be executed by tasks 
    ''' </summary>
    ''' <remarks></remarks>
    Private _WaitingThreadSemaphores As New LinkedList(Of Threading.SemaphoreSlim)

    Private _Rand As New Random

#End Region

#Region "IDisposable Support"

    Private disposedValue As Boolean ' To detect redundant calls

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
