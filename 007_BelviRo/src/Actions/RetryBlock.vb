' Runs a delegate repeatedly until it succeeds, letting a control callback decide after each
' failure whether to retry, rethrow, or swallow the error and return the result type's default.
' Every public overload ends in one of the two core loops at the end of the class, the RunAsync
' and Run that take an info-accepting delegate, a RetryControl callback and options. Void
' delegates are wrapped to return a dummy Boolean, and delegates without an info parameter are
' wrapped to ignore it. A maximum retry count becomes a control wrapper that refuses further
' retries once the failure count passes it. Each attempt gets a RetryInformation holding the
' failures so far, and each failure gets a fresh RetryControl for the callback to fill in.
Namespace Actions
Public Class RetryBlock

    ''' <summary>
    ''' Settings read only by the two core loops; a Nothing passed to any overload is replaced there
    ''' by GetDefault.
    ''' </summary>
    Public Class RunOptions
        ''' <summary>
        ''' Auto and Yes both rethrow cancellation in the async loop, but the sync loop rethrows
        ''' only for Yes, so Auto there lets cancellation reach the control callback like any other
        ''' exception.
        ''' </summary>
        Enum ThrowOnOperationCanceledOptions
            Auto = 0
            Yes = 1
            No = 2
        End Enum
        ''' <summary>
        ''' Called by both core loops whenever the caller passes no options, so Auto is the
        ''' effective default.
        ''' </summary>
        Friend Shared Function GetDefault() As RunOptions
            Return New RunOptions() With {.ThrowOnOperationCanceled = ThrowOnOperationCanceledOptions.Auto}
        End Function
        Public Property ThrowOnOperationCanceled As ThrowOnOperationCanceledOptions = ThrowOnOperationCanceledOptions.Auto
    End Class

    ''' <summary>
    ''' Passed into every attempt; on the first attempt FailureCount is 0 and PreviousException is
    ''' Nothing.
    ''' </summary>
    Public Class RetryInformation(Of TException As Exception)

        ''' <summary>
        ''' True from the second attempt on, because the loops increment the count before the next
        ''' call.
        ''' </summary>
        Public ReadOnly Property IsRetry As Boolean
            Get
                Return (FailureCount > 0)
            End Get
        End Property

        Public ReadOnly Property FailureCount As Integer

        ''' <summary>
        ''' Only failures that match TException are stored here; other exception types end the loop
        ''' before any retry.
        ''' </summary>
        Public ReadOnly Property PreviousException As TException

        Friend Sub New(FailureCount As Integer, PreviousException As TException)
            Me.FailureCount = FailureCount
            Me.PreviousException = PreviousException
        End Sub

    End Class

    ''' <summary>
    ''' Built fresh for each matching failure and handed to the control callback, which sets the
    ''' flags below; the loop reads them right after the callback returns.
    ''' </summary>
    Public Class RetryControl(Of TException As Exception)

        ''' <summary>
        ''' The matching exception that ended the last attempt.
        ''' </summary>
        Public ReadOnly Property Exception As TException

        ''' <summary>
        ''' Already includes the current failure, so it is 1 on the first failure.
        ''' </summary>
        Public ReadOnly Property FailureCount As Integer

        ''' <summary>
        ''' Defaults to False, so a callback that sets nothing causes the exception to be rethrown.
        ''' </summary>
        Public Property ShouldRetry As Boolean

        ''' <summary>
        ''' Checked before ShouldRetry, so when both are set the loop returns the default result
        ''' instead of retrying.
        ''' </summary>
        Public Property ShouldIgnore As Boolean

        ''' <summary>
        ''' Nothing, zero or negative means the next attempt starts at once; a positive value waits
        ''' before it.
        ''' </summary>
        Public Property DelayBeforeRetry As TimeSpan?

        ''' <summary>
        ''' Friend so only the retry loops create it; the loops bump their own counter first, so
        ''' FailureCount is always at least 1.
        ''' </summary>
        Friend Sub New(BlockException As TException, FailureCount As Integer)
            Exception = BlockException
            Me.FailureCount = FailureCount
        End Sub

    End Class

#Region "No Control, No Return, No Info"

    ''' <summary>
    ''' Wraps the task-returning action so it fits the Boolean-returning overload; the dummy False
    ''' is discarded.
    ''' </summary>
    Public Shared Async Function RunAsync(Action As Func(Of Task), MaximumRetryCount As Long,
                                          Optional Options As RunOptions = Nothing) As Task
        ' Resolves to the With Return, No Info overload, which adds a retry-always control capped
        ' by MaximumRetryCount.
        Await RunAsync(Of Boolean)(
            Async Function() As Task(Of Boolean)
                Await Action()
                Return False
            End Function,
            MaximumRetryCount,
            Options
        )
    End Function

    ''' <summary>
    ''' Synchronous twin of the overload above, ending in the blocking core Run.
    ''' </summary>
    Public Shared Sub Run(Action As Action, MaximumRetryCount As Long,
                          Optional Options As RunOptions = Nothing)
        Run(Of Boolean)(
            Function()
                Action()
                Return False
            End Function,
            MaximumRetryCount,
            Options
        )
    End Sub

#End Region

#Region "No Control, No Return, With Info"

    ''' <summary>
    ''' Same as the plain async overload, but the action sees RetryInformation for each attempt.
    ''' </summary>
    Public Shared Async Function RunAsync(Action As Func(Of RetryInformation(Of Exception), Task), MaximumRetryCount As Long,
                                          Optional Options As RunOptions = Nothing) As Task
        Await RunAsync(Of Boolean)(
            Async Function(Info As RetryInformation(Of Exception)) As Task(Of Boolean)
                Await Action(Info)
                Return False
            End Function,
            MaximumRetryCount,
            Options
        )
    End Function

    Public Shared Sub Run(Action As Action(Of RetryInformation(Of Exception)), MaximumRetryCount As Long,
                          Optional Options As RunOptions = Nothing)
        Run(Of Boolean)(
            Function(Info As RetryInformation(Of Exception))
                Action(Info)
                Return False
            End Function,
            MaximumRetryCount,
            Options
        )
    End Sub

#End Region

#Region "No Control, With Return, No Info"

    ''' <summary>
    ''' Uses a control that always asks to retry; the MaximumRetryCount wrapper it reaches is what
    ''' stops the loop.
    ''' </summary>
    Public Shared Function RunAsync(Of TResult)(Func As Func(Of Task(Of TResult)), MaximumRetryCount As Long,
                                                Optional Options As RunOptions = Nothing) As Task(Of TResult)
        Return RunAsync(Of Exception, TResult)(Func,
                        Sub(RC As RetryControl(Of Exception))
                            ' With MaximumRetryCount 2, failures 1 and 2 retry, failure 3 has
                            ' FailureCount 3 > 2 and is rethrown, so the delegate runs at most
                            ' three times; with 0 it runs once.
                            RC.ShouldRetry = True
                        End Sub,
                        MaximumRetryCount,
                        Options)
    End Function

    ''' <summary>
    ''' Synchronous version; retries happen back to back because this control sets no
    ''' DelayBeforeRetry.
    ''' </summary>
    Public Shared Function Run(Of TResult)(Func As Func(Of TResult), MaximumRetryCount As Long,
                                           Optional Options As RunOptions = Nothing) As TResult
        Return Run(Of Exception, TResult)(Func,
                   Sub(RC As RetryControl(Of Exception))
                       RC.ShouldRetry = True
                   End Sub,
                   MaximumRetryCount,
                   Options)
    End Function

#End Region

#Region "No Control, With Return, With Info"

    ''' <summary>
    ''' Like the overload above, but the delegate also receives RetryInformation and can look at the
    ''' previous exception.
    ''' </summary>
    Public Shared Function RunAsync(Of TResult)(Func As Func(Of RetryInformation(Of Exception), Task(Of TResult)), MaximumRetryCount As Long,
                                                Optional Options As RunOptions = Nothing) As Task(Of TResult)
        Return RunAsync(Of Exception, TResult)(Func,
                        Sub(RC As RetryControl(Of Exception))
                            RC.ShouldRetry = True
                        End Sub,
                        MaximumRetryCount,
                        Options)
    End Function

    Public Shared Function Run(Of TResult)(Func As Func(Of RetryInformation(Of Exception), TResult), MaximumRetryCount As Long,
                                           Optional Options As RunOptions = Nothing) As TResult
        Return Run(Of Exception, TResult)(Func,
                   Sub(RC As RetryControl(Of Exception))
                       RC.ShouldRetry = True
                   End Sub,
                   MaximumRetryCount,
                   Options)
    End Function

#End Region

#Region "With Control, No Return, No Info"

    ''' <summary>
    ''' The caller's control decides each retry, still limited by MaximumRetryCount; Exception as
    ''' the type means every exception reaches the callback.
    ''' </summary>
    Public Shared Async Function RunAsync(Action As Func(Of Task), Control As Action(Of RetryControl(Of Exception)), MaximumRetryCount As Long,
                                          Optional Options As RunOptions = Nothing) As Task
        Await RunAsync(Of Boolean)(
            Async Function() As Task(Of Boolean)
                Await Action()
                Return False
            End Function,
            Control,
            MaximumRetryCount,
            Options
        )
    End Function

    ''' <summary>
    ''' Blocking counterpart; the action result is replaced with a dummy False.
    ''' </summary>
    Public Shared Sub Run(Action As Action, Control As Action(Of RetryControl(Of Exception)), MaximumRetryCount As Long,
                          Optional Options As RunOptions = Nothing)
        Run(Of Boolean)(
            Function()
                Action()
                Return False
            End Function,
            Control,
            MaximumRetryCount,
            Options
        )
    End Sub

#End Region

#Region "With Control, No Return, With Info"

    ''' <summary>
    ''' Passes the caller's info-aware action through with a dummy result.
    ''' </summary>
    Public Shared Async Function RunAsync(Action As Func(Of RetryInformation(Of Exception), Task), Control As Action(Of RetryControl(Of Exception)), MaximumRetryCount As Long,
                                          Optional Options As RunOptions = Nothing) As Task
        Await RunAsync(Of Boolean)(
            Async Function(Info As RetryInformation(Of Exception)) As Task(Of Boolean)
                Await Action(Info)
                Return False
            End Function,
            Control,
            MaximumRetryCount,
            Options
        )
    End Function

    Public Shared Sub Run(Action As Action(Of RetryInformation(Of Exception)), Control As Action(Of RetryControl(Of Exception)), MaximumRetryCount As Long,
                          Optional Options As RunOptions = Nothing)
        Run(Of Boolean)(
            Function(Info As RetryInformation(Of Exception))
                Action(Info)
                Return False
            End Function,
            Control,
            MaximumRetryCount,
            Options
        )
    End Sub

#End Region

#Region "With Control, With Return, No Info"

    ''' <summary>
    ''' Narrows TException to Exception and delegates to the specific-type overload with a count
    ''' limit.
    ''' </summary>
    Public Shared Function RunAsync(Of TResult)(Func As Func(Of Task(Of TResult)), Control As Action(Of RetryControl(Of Exception)), MaximumRetryCount As Long,
                                                Optional Options As RunOptions = Nothing) As Task(Of TResult)
        Return RunAsync(Of Exception, TResult)(Func, Control, MaximumRetryCount, Options)
    End Function

    Public Shared Function Run(Of TResult)(Func As Func(Of TResult), Control As Action(Of RetryControl(Of Exception)), MaximumRetryCount As Long,
                                           Optional Options As RunOptions = Nothing) As TResult
        Return Run(Of Exception, TResult)(Func, Control, MaximumRetryCount, Options)
    End Function

#End Region

#Region "With Control, With Return, With Info"

    Public Shared Function RunAsync(Of TResult)(Func As Func(Of RetryInformation(Of Exception), Task(Of TResult)), Control As Action(Of RetryControl(Of Exception)), MaximumRetryCount As Long,
                                                Optional Options As RunOptions = Nothing) As Task(Of TResult)
        Return RunAsync(Of Exception, TResult)(Func, Control, MaximumRetryCount, Options)
    End Function

    Public Shared Function Run(Of TResult)(Func As Func(Of RetryInformation(Of Exception), TResult), Control As Action(Of RetryControl(Of Exception)), MaximumRetryCount As Long,
                                           Optional Options As RunOptions = Nothing) As TResult
        Return Run(Of Exception, TResult)(Func, Control, MaximumRetryCount, Options)
    End Function

#End Region

#Region "Specific Exception Type, No Return, No Info"

    ''' <summary>
    ''' Only exceptions of TException reach Control; any other type ends the loop at once.
    ''' </summary>
    Public Shared Async Function RunAsync(Of TException As Exception)(Action As Func(Of Task), Control As Action(Of RetryControl(Of TException)), MaximumRetryCount As Long,
                                                                      Optional Options As RunOptions = Nothing) As Task
        Await RunAsync(Of TException, Boolean)(
            Async Function() As Task(Of Boolean)
                Await Action()
                Return False
            End Function,
            Control,
            MaximumRetryCount,
            Options
        )
    End Function

    ''' <summary>
    ''' Synchronous variant of the specific-type, count-limited action overload.
    ''' </summary>
    Public Shared Sub Run(Of TException As Exception)(Action As Action, Control As Action(Of RetryControl(Of TException)), MaximumRetryCount As Long,
                                                      Optional Options As RunOptions = Nothing)
        Run(Of TException, Boolean)(
            Function()
                Action()
                Return False
            End Function,
            Control,
            MaximumRetryCount,
            Options
        )
    End Sub

#End Region

#Region "Specific Exception Type, No Return, With Info"

    ''' <summary>
    ''' Same as above, but the action receives typed RetryInformation with the previous TException.
    ''' </summary>
    Public Shared Async Function RunAsync(Of TException As Exception)(Action As Func(Of RetryInformation(Of TException), Task), Control As Action(Of RetryControl(Of TException)), MaximumRetryCount As Long,
                                                                      Optional Options As RunOptions = Nothing) As Task
        Await RunAsync(Of TException, Boolean)(
            Async Function(Info As RetryInformation(Of TException)) As Task(Of Boolean)
                Await Action(Info)
                Return False
            End Function,
            Control,
            MaximumRetryCount,
            Options
        )
    End Function

    Public Shared Sub Run(Of TException As Exception)(Action As Action(Of RetryInformation(Of TException)), Control As Action(Of RetryControl(Of TException)), MaximumRetryCount As Long,
                                                      Optional Options As RunOptions = Nothing)
        Run(Of TException, Boolean)(
            Function(Info As RetryInformation(Of TException))
                Action(Info)
                Return False
            End Function,
            Control,
            MaximumRetryCount,
            Options
        )
    End Sub

#End Region

#Region "Specific Exception Type, With Return, No Info"

    ''' <summary>
    ''' Three arguments with a parameterless delegate resolve to the no-max-count overload that
    ''' wraps Func to ignore its info argument.
    ''' </summary>
    Public Shared Function RunAsync(Of TException As Exception, TResult)(Func As Func(Of Task(Of TResult)), Control As Action(Of RetryControl(Of TException)), MaximumRetryCount As Long,
                                                                         Optional Options As RunOptions = Nothing) As Task(Of TResult)
        Return RunAsync(Of TException, TResult)(
            Func,
            Sub(RC As RetryControl(Of TException))
                ' FailureCount is capped at Integer.MaxValue, so a MaximumRetryCount at or above
                ' that value never ends the loop here.
                If RC.FailureCount > MaximumRetryCount Then
                    ' Leaving ShouldRetry False and ShouldIgnore untouched makes the core loop
                    ' rethrow the current exception.
                    RC.ShouldRetry = False
                    Return
                End If
                ' The caller's callback is consulted only while the limit has not been passed, and
                ' may still refuse, ignore or delay.
                Control(RC)
            End Sub,
            Options
        )
    End Function

    ''' <summary>
    ''' Blocking form of the count-limiting wrapper; same limit arithmetic as the async one.
    ''' </summary>
    Public Shared Function Run(Of TException As Exception, TResult)(Func As Func(Of TResult), Control As Action(Of RetryControl(Of TException)), MaximumRetryCount As Long,
                                                                    Optional Options As RunOptions = Nothing) As TResult
        Return Run(Of TException, TResult)(
            Func,
            Sub(RC As RetryControl(Of TException))
                If RC.FailureCount > MaximumRetryCount Then
                    RC.ShouldRetry = False
                    Return
                End If
                Control(RC)
            End Sub,
            Options
        )
    End Function

#End Region

#Region "Specific Exception Type, With Return, With Info"

    ''' <summary>
    ''' Info-aware form of the count-limiting wrapper, passing Func straight to the core loop.
    ''' </summary>
    Public Shared Function RunAsync(Of TException As Exception, TResult)(Func As Func(Of RetryInformation(Of TException), Task(Of TResult)), Control As Action(Of RetryControl(Of TException)), MaximumRetryCount As Long,
                                                                         Optional Options As RunOptions = Nothing) As Task(Of TResult)
        Return RunAsync(Of TException, TResult)(
            Func,
            Sub(RC As RetryControl(Of TException))
                If RC.FailureCount > MaximumRetryCount Then
                    RC.ShouldRetry = False
                    Return
                End If
                Control(RC)
            End Sub,
            Options
        )
    End Function

    ''' <summary>
    ''' Blocking info-aware count-limiting wrapper; the three-argument call reaches the synchronous
    ''' core loop.
    ''' </summary>
    Public Shared Function Run(Of TException As Exception, TResult)(Func As Func(Of RetryInformation(Of TException), TResult), Control As Action(Of RetryControl(Of TException)), MaximumRetryCount As Long,
                                                                    Optional Options As RunOptions = Nothing) As TResult
        Return Run(Of TException, TResult)(
            Func,
            Sub(RC As RetryControl(Of TException))
                If RC.FailureCount > MaximumRetryCount Then
                    RC.ShouldRetry = False
                    Return
                End If
                Control(RC)
            End Sub,
            Options
        )
    End Function

#End Region

#Region "No Max Count, With Control, No Return, No Info"

    ''' <summary>
    ''' No count limit: only the control callback can stop retrying, so a callback that always sets
    ''' ShouldRetry loops until success.
    ''' </summary>
    Public Shared Async Function RunAsync(Action As Func(Of Task), Control As Action(Of RetryControl(Of Exception)),
                                          Optional Options As RunOptions = Nothing) As Task
        Await RunAsync(Of Boolean)(
            Async Function() As Task(Of Boolean)
                Await Action()
                Return False
            End Function,
            Control,
            Options
        )
    End Function

    ''' <summary>
    ''' Blocking variant without a limit; ends only on success, rethrow or ignore.
    ''' </summary>
    Public Shared Sub Run(Action As Action, Control As Action(Of RetryControl(Of Exception)),
                          Optional Options As RunOptions = Nothing)
        Run(Of Boolean)(
            Function()
                Action()
                Return False
            End Function,
            Control,
            Options
        )
    End Sub

#End Region

#Region "No Max Count, With Control, No Return, With Info"

    ''' <summary>
    ''' Info-aware action without a count limit; the dummy False result is discarded.
    ''' </summary>
    Public Shared Async Function RunAsync(Action As Func(Of RetryInformation(Of Exception), Task), Control As Action(Of RetryControl(Of Exception)),
                                          Optional Options As RunOptions = Nothing) As Task
        Await RunAsync(Of Boolean)(
            Async Function(Info As RetryInformation(Of Exception)) As Task(Of Boolean)
                Await Action(Info)
                Return False
            End Function,
            Control,
            Options
        )
    End Function

    ''' <summary>
    ''' Blocking info-aware action without a count limit.
    ''' </summary>
    Public Shared Sub Run(Action As Action(Of RetryInformation(Of Exception)), Control As Action(Of RetryControl(Of Exception)),
                          Optional Options As RunOptions = Nothing)
        Run(Of Boolean)(
            Function(Info As RetryInformation(Of Exception))
                Action(Info)
                Return False
            End Function,
            Control,
            Options
        )
    End Sub

#End Region

#Region "No Max Count, With Control, With Return, No Info"

    ''' <summary>
    ''' Adapts a delegate without info to the core signature by discarding the RetryInformation
    ''' argument.
    ''' </summary>
    Public Shared Function RunAsync(Of TResult)(Func As Func(Of Task(Of TResult)), Control As Action(Of RetryControl(Of Exception)),
                                                Optional Options As RunOptions = Nothing) As Task(Of TResult)
        Return RunAsync(Of Exception, TResult)(
            Function(Info As RetryInformation(Of Exception)) As Task(Of TResult)
                ' Func is called anew each attempt, so each retry gets a new task rather than
                ' awaiting a failed one again.
                Return Func()
            End Function,
            Control,
            Options
        )
    End Function

    ''' <summary>
    ''' Synchronous adapter that drops the info argument before reaching the core Run.
    ''' </summary>
    Public Shared Function Run(Of TResult)(Func As Func(Of TResult), Control As Action(Of RetryControl(Of Exception)),
                                           Optional Options As RunOptions = Nothing) As TResult
        Return Run(Of Exception, TResult)(
            Function(Info As RetryInformation(Of Exception)) As TResult
                Return Func()
            End Function,
            Control,
            Options
        )
    End Function

#End Region

#Region "No Max Count, With Control, With Return, With Info"

    ''' <summary>
    ''' Fixes TException to Exception and calls the async core loop directly.
    ''' </summary>
    Public Shared Function RunAsync(Of TResult)(Func As Func(Of RetryInformation(Of Exception), Task(Of TResult)), Control As Action(Of RetryControl(Of Exception)),
                                                Optional Options As RunOptions = Nothing) As Task(Of TResult)
        Return RunAsync(Of Exception, TResult)(Func, Control, Options)
    End Function

    ''' <summary>
    ''' Fixes TException to Exception and calls the synchronous core loop directly.
    ''' </summary>
    Public Shared Function Run(Of TResult)(Func As Func(Of RetryInformation(Of Exception), TResult), Control As Action(Of RetryControl(Of Exception)),
                                           Optional Options As RunOptions = Nothing) As TResult
        Return Run(Of Exception, TResult)(Func, Control, Options)
    End Function

#End Region

#Region "No Max Count, Specific Exception Type, No Return, No Info"

    ''' <summary>
    ''' Wraps the action so it takes and ignores RetryInformation and returns a dummy Boolean.
    ''' </summary>
    Public Shared Async Function RunAsync(Of TException As Exception)(Action As Func(Of Task), Control As Action(Of RetryControl(Of TException)),
                                                                      Optional Options As RunOptions = Nothing) As Task
        Await RunAsync(Of TException, Boolean)(
            Async Function(Info As RetryInformation(Of TException)) As Task(Of Boolean)
                Await Action()
                Return False
            End Function,
            Control,
            Options
        )
    End Function

    ''' <summary>
    ''' A parameterless lambda resolves to the info-discarding overload, which then reaches the core
    ''' Run.
    ''' </summary>
    Public Shared Sub Run(Of TException As Exception)(Action As Action, Control As Action(Of RetryControl(Of TException)),
                                                      Optional Options As RunOptions = Nothing)
        Run(Of TException, Boolean)(
            Function()
                Action()
                Return False
            End Function,
            Control,
            Options
        )
    End Sub

#End Region

#Region "No Max Count, Specific Exception Type, No Return, With Info"

    ''' <summary>
    ''' Info-aware typed action; the dummy result lets it share the core loop's TResult signature.
    ''' </summary>
    Public Shared Async Function RunAsync(Of TException As Exception)(Action As Func(Of RetryInformation(Of TException), Task), Control As Action(Of RetryControl(Of TException)),
                                                                      Optional Options As RunOptions = Nothing) As Task
        Await RunAsync(Of TException, Boolean)(
            Async Function(Info As RetryInformation(Of TException)) As Task(Of Boolean)
                Await Action(Info)
                Return False
            End Function,
            Control,
            Options
        )
    End Function

    ''' <summary>
    ''' Blocking info-aware typed action with no count limit.
    ''' </summary>
    Public Shared Sub Run(Of TException As Exception)(Action As Action(Of RetryInformation(Of TException)), Control As Action(Of RetryControl(Of TException)),
                                                      Optional Options As RunOptions = Nothing)
        Run(Of TException, Boolean)(
            Function(Info As RetryInformation(Of TException))
                Action(Info)
                Return False
            End Function,
            Control,
            Options
        )
    End Sub

#End Region

#Region "No Max Count, Specific Exception Type, With Return, No Info"

    ''' <summary>
    ''' Wraps Func to ignore RetryInformation so the async core loop can call it.
    ''' </summary>
    Public Shared Function RunAsync(Of TException As Exception, TResult)(Func As Func(Of Task(Of TResult)), Control As Action(Of RetryControl(Of TException)),
                                                                         Optional Options As RunOptions = Nothing) As Task(Of TResult)
        Return RunAsync(Of TException, TResult)(
            Function(Info As RetryInformation(Of TException)) As Task(Of TResult)
                Return Func()
            End Function,
            Control,
            Options
        )
    End Function

    ''' <summary>
    ''' Synchronous twin: discards the info argument and defers to the core Run.
    ''' </summary>
    Public Shared Function Run(Of TException As Exception, TResult)(Func As Func(Of TResult), Control As Action(Of RetryControl(Of TException)),
                                                                    Optional Options As RunOptions = Nothing) As TResult
        Return Run(Of TException, TResult)(
            Function(Info As RetryInformation(Of TException)) As TResult
                Return Func()
            End Function,
            Control,
            Options
        )
    End Function

#End Region

#Region "No Max Count, Specific Exception Type, With Return, With Info"

    ''' <summary>
    ''' Core async loop: every async overload ends here; it awaits each attempt, sorts out
    ''' cancellation, asks Control about matching failures and waits any requested delay.
    ''' </summary>
    Public Shared Async Function RunAsync(Of TException As Exception, TResult)(Func As Func(Of RetryInformation(Of TException), Task(Of TResult)), Control As Action(Of RetryControl(Of TException)),
                                                                               Options As RunOptions) As Task(Of TResult)

        ' Options is required here, but the wrappers pass through the Nothing default, so it is
        ' filled in before use.
        Options = If(Options, RunOptions.GetDefault())

        ' Counts failures so far; passed to each attempt and to RetryControl.
        Dim Retry As Integer = 0
        Dim LastException As TException = Nothing

        Dim Info As RetryControl(Of TException)

        ' Visual Basic does not allow Await inside a Catch block, so the requested delay is stored
        ' here and awaited after End Try.
        Dim Delay As TimeSpan? = Nothing

        While True
            ' Cleared each pass so a delay from an earlier failure is never reused.
            Delay = Nothing

            Try

                ' A successful attempt returns straight out of the loop; a faulted task throws
                ' here when awaited.
                Return Await Func(New RetryInformation(Of TException)(Retry, LastException))

            Catch ex As Exception
                ' Under Auto or Yes a cancellation is rethrown before counting or consulting
                ' Control, so it neither retries nor is ignored.
                If Options.ThrowOnOperationCanceled = RunOptions.ThrowOnOperationCanceledOptions.Auto OrElse Options.ThrowOnOperationCanceled = RunOptions.ThrowOnOperationCanceledOptions.Yes Then
                    ' An AggregateException counts as a cancellation when any of its inner
                    ' exceptions is an OperationCanceledException.
                    Dim aggEx = TryCast(ex, AggregateException)
                    If aggEx IsNot Nothing Then
                        ' check if any inner exception is a cancellation
                        If aggEx.InnerExceptions IsNot Nothing AndAlso
                           aggEx.InnerExceptions.OfType(Of OperationCanceledException).Any() Then
                            Throw
                        End If
                    Else
                        ' TypeOf also matches subclasses of OperationCanceledException.
                        If TypeOf ex Is OperationCanceledException Then
                            Throw
                        End If
                    End If
                End If

                ' Caps the counter so it cannot overflow; it stays at Integer.MaxValue under
                ' endless retries.
                If Retry < Integer.MaxValue Then
                    Retry += 1
                End If

                ' The failure is matched against TException; a Nothing result means a different
                ' type, rethrown below.
                Dim CtrEx As TException = TryCast(ex, TException)
                If CtrEx IsNot Nothing Then
                    LastException = CtrEx
                    Info = New RetryControl(Of TException)(CtrEx, Retry)
                    ' Runs synchronously, so its flags are final by the time they are read below.
                    Control(Info)
                    If Info.ShouldIgnore Then
                        ' Returns TResult's default, so the awaiting caller gets Nothing or zero
                        ' with no sign of the failure.
                        Return Nothing
                    ElseIf Not Info.ShouldRetry Then
                        ' Rethrows the caught exception object itself, so the caller sees the
                        ' TException and not a wrapper.
                        Throw CtrEx
                    Else
                        ' Only the retry branch reaches the code after End Try; every other branch
                        ' returns or throws.
                        Delay = Info.DelayBeforeRetry
                    End If
                Else
                    ' A non-matching exception is rethrown as is, without consulting Control or
                    ' retrying.
                    Throw
                End If
            End Try

            If Delay.HasValue Then
                ' Zero or negative delays are skipped so the next attempt starts at once.
                If Delay.Value > TimeSpan.Zero Then
                    ' do not use Thread.Sleep since it will block a thread
                    Await Task.Delay(Delay.Value)
                End If
            End If
        End While
    End Function

    ''' <summary>
    ''' Core blocking loop: every synchronous overload ends here; it follows the async loop's steps
    ''' but sleeps the thread between attempts.
    ''' </summary>
    Public Shared Function Run(Of TException As Exception, TResult)(Func As Func(Of RetryInformation(Of TException), TResult), Control As Action(Of RetryControl(Of TException)),
                                                                    Options As RunOptions) As TResult

        ' Same replacement of missing options as in the async loop.
        Options = If(Options, RunOptions.GetDefault())

        ' Set only by a successful attempt; failures either leave the method or continue the loop
        ' before it is read.
        Dim ReturnValue As TResult
        Dim Retry As Integer = 0
        Dim LastException As TException = Nothing

        While True
            Try

                ' Func gets the failures so far and the last matching exception; on the first call
                ' these are 0 and Nothing.
                ReturnValue = Func(New RetryInformation(Of TException)(Retry, LastException))

            Catch ex As Exception
                ' Unlike the async loop, only Yes is checked here, so under Auto and No a
                ' cancellation goes on to the type match and Control.
                If Options.ThrowOnOperationCanceled = RunOptions.ThrowOnOperationCanceledOptions.Yes Then
                    Dim aggEx = TryCast(ex, AggregateException)
                    If aggEx IsNot Nothing Then
                        ' check if any inner exception is a cancellation
                        If aggEx.InnerExceptions IsNot Nothing AndAlso
                           aggEx.InnerExceptions.OfType(Of OperationCanceledException).Any() Then
                            Throw
                        End If
                    Else
                        If TypeOf ex Is OperationCanceledException Then
                            Throw
                        End If
                    End If
                End If

                ' Same overflow cap as the async loop.
                If Retry < Integer.MaxValue Then
                    Retry += 1
                End If

                Dim CtrEx As TException = TryCast(ex, TException)
                If CtrEx IsNot Nothing Then
                    LastException = CtrEx
                    ' A new control object per failure, so flags set by an earlier callback never
                    ' carry over.
                    Dim CtrInfo As New RetryControl(Of TException)(CtrEx, Retry)
                    Control(CtrInfo)
                    If CtrInfo.ShouldIgnore Then
                        ' Ignoring returns TResult's default at once, ending all retries.
                        Return Nothing
                    ElseIf Not CtrInfo.ShouldRetry Then
                        ' ShouldIgnore is checked first, so this rethrow happens only when neither
                        ' flag is set.
                        Throw CtrEx
                    Else
                        If CtrInfo.DelayBeforeRetry.HasValue Then
                            If CtrInfo.DelayBeforeRetry.Value > TimeSpan.Zero Then
                                ' Blocks the calling thread for the requested delay before the
                                ' next attempt.
                                Threading.Thread.Sleep(CtrInfo.DelayBeforeRetry.Value)
                            End If
                        End If
                    End If
                Else
                    ' Exceptions that are not TException skip Control and propagate unchanged.
                    Throw
                End If

                ' After a retry decision the loop goes back to the Try and calls Func again.
                Continue While
            End Try
            ' Reached only when Func returned without throwing.
            Exit While
        End While
        ' The value of the single successful attempt.
        Return ReturnValue
    End Function

#End Region

End Class
End Namespace
