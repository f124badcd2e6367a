Imports System.Collections.Concurrent
''' <summary>
''' Each job registers a CancellationTokenSource under a fresh Guid and then takes the single
''' semaphore slot, so the dictionary holds running and waiting jobs alike.
''' </summary>
Public Class CancellableTaskQueue

    Private _isEnabled As Boolean = True

    Private _cancellationTokenSources As New ConcurrentDictionary(Of Guid, System.Threading.CancellationTokenSource)
    ''' <summary>
    ''' A count of 1 lets at most one job, synchronous or async, run at a time.
    ''' </summary>
    Private _semaphoreSlim As New System.Threading.SemaphoreSlim(1)

    Public ReadOnly Property IsExecuting As Boolean
        Get
            ' True while any job is registered, including jobs still waiting for the semaphore,
            ' not just the one running.
            Return _cancellationTokenSources.Count > 0
        End Get
    End Property


    Public Function ExecuteWhenEmpty(ByVal functionToExecute As System.Func(Of Object(), Object), ParamArray args() As Object) As Object
        ' Blocks the calling thread until the semaphore is free. No token source is registered, so
        ' Cancel and newer jobs cannot cancel this call, and IsExecuting does not count it.
        _semaphoreSlim.Wait()
        Try
            Return functionToExecute(args)
        Catch ex As OperationCanceledException
            'Catch the cancelled task between await calls.
            Return Nothing
        Finally
            ' Released in Finally so a job that throws anything still frees the queue; exceptions
            ' other than cancellation reach the caller.
            _semaphoreSlim.Release()
        End Try
    End Function

    Public Sub StopFutureTasks()
        ' Only checked when a job starts; jobs already registered keep running or waiting. No
        ' member here sets the flag back to True.
        _isEnabled = False
    End Sub

    Public Sub Cancel()
        ' Signals every registered job, including the one running; entries stay in the dictionary
        ' until each job's Finally removes its own.
        SyncLock _cancellationTokenSources
            For Each cancellationTokenSource In _cancellationTokenSources.Values
                cancellationTokenSource.Cancel()
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Guarantees that only one task will run at a time. Previously queued tasks will also be cancelled and exit gracefully.
    ''' Ensure that this function has a "Using cancellationToken As System.Threading.CancellationToken" at the start.
    ''' Also ensure that frequency check cancellationToken.ThrowIfCancellationRequested() since WaitAsync doesn't respect cancellationTokens.
    ''' </summary>
    ''' <param name="functionToExecute"></param>
    ''' <returns></returns>
    Public Async Function ExecuteTaskAsyncWhenEmpty(ByVal functionToExecute As System.Func(Of Object(), System.Threading.CancellationToken, Task), ParamArray args() As Object) As Task
        If _isEnabled = False Then Exit Function

        Dim taskGuid = Guid.NewGuid
        Using cancellationTokenSource As New Threading.CancellationTokenSource
            ' TryAdd fails only when the key already exists, so a fresh Guid is drawn until the
            ' key is unique.
            While _cancellationTokenSources.TryAdd(taskGuid, cancellationTokenSource) = False
                taskGuid = Guid.NewGuid
            End While
            ' Unlike ExecuteTask, this does not cancel older jobs; it just waits behind them.
            Await _semaphoreSlim.WaitAsync
            Try
                ' WaitAsync is called without the token, so a job cancelled while queued still
                ' waits its turn; this check then makes it exit before its function runs.
                cancellationTokenSource.Token.ThrowIfCancellationRequested()
                Await functionToExecute(args, cancellationTokenSource.Token)
            Catch ex As OperationCanceledException
                'Catch the cancelled task between await calls.
            Finally
                ' Only this call removes its own key, so the loop is expected to end on its first
                ' pass.
                SyncLock _cancellationTokenSources
                    While _cancellationTokenSources.TryRemove(taskGuid, Nothing) = False
                    End While
                End SyncLock
                _semaphoreSlim.Release()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Guarantees that only one task will run at a time. Previously queued tasks will also be cancelled and exit gracefully.
    ''' Ensure that this function has a "Using cancellationToken As System.Threading.CancellationToken" at the start.
    ''' Also ensure that frequency check cancellationToken.ThrowIfCancellationRequested() since WaitAsync doesn't respect cancellationTokens.
    ''' </summary>
    ''' <param name="functionToExecute"></param>
    ''' <returns></returns>
    Public Async Sub ExecuteTask(ByVal functionToExecute As System.Func(Of Object(), System.Threading.CancellationToken, Task), ParamArray args() As Object)
        If _isEnabled = False Then Exit Sub

        Dim taskGuid = Guid.NewGuid
        Dim cancellationTokenSource As New Threading.CancellationTokenSource
        While _cancellationTokenSources.TryAdd(taskGuid, cancellationTokenSource) = False
            taskGuid = Guid.NewGuid
        End While

        'Wait for previous tasks to cancel.
        Await System.Threading.Tasks.Task.Run(
            Sub()
                ' SyncLock excludes only other SyncLock blocks on this object, which here are the
                ' cancel sweeps and the Finally removals of the ExecuteTask overloads and
                ' ExecuteTaskAsync.
                SyncLock _cancellationTokenSources
                    'Each job disposes its own CancellationTokenSource when it ends.
                    For Each tokenSource In _cancellationTokenSources.Values
                        ' Skips only this call's own source (same instance), so a new request
                        ' cancels every older job, waiting or running, and the newest one is left
                        ' to run.
                        If cancellationTokenSource.Equals(tokenSource) Then Continue For
                        tokenSource.Cancel()
                    Next
                End SyncLock
            End Sub)

        Await _semaphoreSlim.WaitAsync
        Try
            cancellationTokenSource.Token.ThrowIfCancellationRequested()
            Await functionToExecute(args, cancellationTokenSource.Token)
        Catch ex As OperationCanceledException
            'Catch the cancelled task between await calls.
        Finally
            SyncLock _cancellationTokenSources
                While _cancellationTokenSources.TryRemove(taskGuid, Nothing) = False
                End While
                cancellationTokenSource.Dispose()
            End SyncLock
            _semaphoreSlim.Release()
        End Try
    End Sub

    Public Async Function ExecuteTask(ByVal functionToExecute As System.Func(Of Object(), System.Threading.CancellationToken, Task(Of Object)), ParamArray args() As Object) As Task(Of Object)
        ' Nothing is returned both when disabled and when cancelled, so callers cannot tell these
        ' cases apart from a function that returned Nothing.
        If _isEnabled = False Then Return Nothing

        Dim taskGuid = Guid.NewGuid
        Dim cancellationTokenSource As New Threading.CancellationTokenSource
        While _cancellationTokenSources.TryAdd(taskGuid, cancellationTokenSource) = False
            taskGuid = Guid.NewGuid
        End While

        'Wait for previous tasks to cancel.
        Await System.Threading.Tasks.Task.Run(
            Sub()
                SyncLock _cancellationTokenSources
                    'Each job disposes its own CancellationTokenSource when it ends.
                    For Each tokenSource In _cancellationTokenSources.Values
                        If cancellationTokenSource.Equals(tokenSource) Then Continue For
                        tokenSource.Cancel()
                    Next
                End SyncLock
            End Sub)

        Await _semaphoreSlim.WaitAsync
        Try
            cancellationTokenSource.Token.ThrowIfCancellationRequested()
            Dim result As Object = Await functionToExecute(args, cancellationTokenSource.Token)
            Return result
        Catch ex As OperationCanceledException
            'Catch the cancelled task between await calls.
            Return Nothing
        Finally
            SyncLock _cancellationTokenSources
                While _cancellationTokenSources.TryRemove(taskGuid, Nothing) = False
                End While
                cancellationTokenSource.Dispose()
            End SyncLock
            _semaphoreSlim.Release()
        End Try
    End Function

    ''' <summary>
    ''' Guarantees that only one task will run at a time. Previously queued tasks will also be cancelled and exit gracefully.
    ''' Ensure that this function has a "Using cancellationToken As System.Threading.CancellationToken" at the start.
    ''' Also ensure that frequency check cancellationToken.ThrowIfCancellationRequested() since WaitAsync doesn't respect cancellationTokens.
    ''' </summary>
    ''' <param name="functionToExecute"></param>
    ''' <returns></returns>
    Public Async Function ExecuteTask(ByVal functionToExecute As System.Func(Of Object(), System.Threading.CancellationToken, Object), ParamArray args() As Object) As Task(Of Object)
        If _isEnabled = False Then Return Nothing

        Dim taskGuid = Guid.NewGuid
        Using cancellationTokenSource As New Threading.CancellationTokenSource
            While _cancellationTokenSources.TryAdd(taskGuid, cancellationTokenSource) = False
                taskGuid = Guid.NewGuid
            End While


            'Wait for previous tasks to cancel.
            Await System.Threading.Tasks.Task.Run(
                Sub()
                    SyncLock _cancellationTokenSources
                        'Each job disposes its own CancellationTokenSource when it ends.
                        For Each tokenSource In _cancellationTokenSources.Values
                            If cancellationTokenSource.Equals(tokenSource) Then Continue For
                            tokenSource.Cancel()
                        Next
                    End SyncLock
                End Sub)
            Await _semaphoreSlim.WaitAsync
            Try
                cancellationTokenSource.Token.ThrowIfCancellationRequested()
                ' The function runs synchronously while the semaphore is held; it can stop early
                ' only by checking the token itself.
                Return functionToExecute(args, cancellationTokenSource.Token)
            Catch ex As OperationCanceledException
                'Catch the cancelled task between await calls.
                Return Nothing
            Finally
                SyncLock _cancellationTokenSources
                    While _cancellationTokenSources.TryRemove(taskGuid, Nothing) = False
                    End While
                End SyncLock
                _semaphoreSlim.Release()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Queues the next task, but still allows the previous task to run. This guarantees that the next task will run after the first task completes.
    ''' However if there are 2 or more future tasks queued, the middle tasks are irrelavent and therefore cancelled and exit gracefully when encountered.
    ''' </summary>
    ''' <param name="functionToExecute"></param>
    ''' <returns></returns>
    Public Async Function ExecuteTaskAsync(ByVal functionToExecute As System.Func(Of Object(), System.Threading.CancellationToken, Task), ParamArray args() As Object) As Task
        If _isEnabled = False Then Exit Function

        Dim taskGuid = Guid.NewGuid
        Using cancellationTokenSource As New Threading.CancellationTokenSource
            While _cancellationTokenSources.TryAdd(taskGuid, cancellationTokenSource) = False
                taskGuid = Guid.NewGuid
            End While

            'Wait for previous tasks to cancel.
            Await System.Threading.Tasks.Task.Run(
                Sub()
                    SyncLock _cancellationTokenSources
                        'Each job disposes its own CancellationTokenSource when it ends.
                        For Each tokenSource In _cancellationTokenSources.Values
                            If cancellationTokenSource.Equals(tokenSource) Then Continue For
                            tokenSource.Cancel()
                        Next
                    End SyncLock
                End Sub)

            Await _semaphoreSlim.WaitAsync
            Try
                cancellationTokenSource.Token.ThrowIfCancellationRequested()
                Await functionToExecute(args, cancellationTokenSource.Token)
            Catch ex As OperationCanceledException
                'Catch the cancelled task between await calls.
            Finally
                SyncLock _cancellationTokenSources
                    'Catch the cancelled task that hasn't properly disposed itself.
                    Dim cts As System.Threading.CancellationTokenSource = Nothing
                    While _cancellationTokenSources.TryRemove(taskGuid, cts) = False
                    End While
                    ' Removal and disposal happen under the same lock as the cancel sweeps, so a
                    ' sweep never reaches this source after it is disposed.
                    cts.Dispose()
                End SyncLock
                _semaphoreSlim.Release()
            End Try
        End Using
    End Function
End Class
