' Runs a long job from a WPF window as a fixed sequence of overridable steps, optionally showing a
' progress window owned by that window. Execute moves onto the UI thread, runs the pre-checks and
' validation there, shows the progress window, then runs ExecuteProcessAsync on the thread pool.
' Subclasses drive progress through Status, SubStatus, PerformStep and related members, which
' compute percentages and push TaskProgress objects through Progress to ShowProgress, which copies
' them into the window. A progress sink and cancellation source can be taken from another task
' with UseExistingProgress, in which case no window is created here and reports go to that sink.
Imports System.ComponentModel
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media

Namespace Processing
    Public MustInherit Class ProcessingTask
        Private _callerWindow As Window
        Private _taskProgressWindow As WndTaskProgress
        Public Sub New(callerWindow As Window)
            _callerWindow = callerWindow
        End Sub

        Protected Overridable Function Initialize() As Task
            Return Task.CompletedTask
        End Function
        Protected Overridable Function BeforeValidation() As Task
            Return Task.CompletedTask
        End Function

        Protected MustOverride Sub Validate()
        Protected Overridable Function ValidateAsync() As Task
            Return Task.CompletedTask
        End Function

        Protected MustOverride Function ExecuteProcessAsync() As Task

        Protected MustOverride ReadOnly Property TaskDisplayName As String
        Protected MustOverride Sub CleanUpAfterException()

        Public ReadOnly Property CallerWindow As Window
            Get
                Return _callerWindow
            End Get
        End Property
        Public ReadOnly Property TaskProgressWindow As WndTaskProgress
            Get
                Return _taskProgressWindow
            End Get
        End Property

        Protected Overridable ReadOnly Property TaskProgressWindowIconOverride As ImageSource
            Get
                Return Nothing
            End Get
        End Property

        Public Property HideProgressWindow As Boolean = False
        Private Property ExistingProgress As IProgress(Of TaskProgress)
        Private Property ExistingCancellationTokenSource As CancellationTokenSource
        ''' <summary>
        ''' Must be called before Execute: once a sink is set, BuildAndShowProgressWindow skips
        ''' creating a window, so this task reports into the other task's display and shares its
        ''' cancellation source.
        ''' </summary>
        Public Sub UseExistingProgress(progress As IProgress(Of TaskProgress), cancellationTokenSource As CancellationTokenSource)
            ExistingProgress = progress
            ExistingCancellationTokenSource = cancellationTokenSource
        End Sub
        ''' <summary>
        ''' Prefers the shared source, then the progress window's source; with neither, each read
        ''' yields a new, separate source, so tokens taken from it are not linked to any Cancel
        ''' button.
        ''' </summary>
        Protected ReadOnly Property CancellationTokenSource As CancellationTokenSource
            Get
                If ExistingCancellationTokenSource IsNot Nothing Then
                    Return ExistingCancellationTokenSource
                ElseIf _taskProgressWindow IsNot Nothing Then
                    Return _taskProgressWindow.CancellationTokenSource
                Else
                    Return New CancellationTokenSource
                End If
            End Get
        End Property

        ''' <summary>
        ''' Progress(Of T) posts callbacks to the synchronization context current when it is built,
        ''' so reports made from ExecuteProcessAsync on the thread pool reach ShowProgress on the UI
        ''' thread when the task is constructed there.
        ''' </summary>
        Private _progress As Progress(Of TaskProgress) = New Progress(Of TaskProgress)(AddressOf ShowProgress)
        Protected ReadOnly Property Progress As IProgress(Of TaskProgress)
            Get
                If ExistingProgress Is Nothing Then
                    Return _progress
                Else
                    Return ExistingProgress
                End If
            End Get
        End Property

        ''' <summary>
        ''' Attached only while Execute runs, so the caller window cannot close under a running
        ''' task.
        ''' </summary>
        Private Sub CallerWindow_Closing(sender As Object, e As CancelEventArgs)
            e.Cancel = True
        End Sub
        ''' <summary>
        ''' Skipped when HideProgressWindow is set or another task's sink is in use; otherwise the
        ''' window takes the caller as owner, the override icon or the caller's icon, and a new
        ''' cancellation source that enables its Cancel button.
        ''' </summary>
        Private Sub BuildAndShowProgressWindow()
            If HideProgressWindow = False AndAlso ExistingProgress Is Nothing Then
                'Affichage fenêtre de progression
                _taskProgressWindow = New WndTaskProgress
                _taskProgressWindow.Title = TaskDisplayName
                _taskProgressWindow.Owner = _callerWindow
                If TaskProgressWindowIconOverride IsNot Nothing Then
                    _taskProgressWindow.Icon = TaskProgressWindowIconOverride
                Else
                    _taskProgressWindow.Icon = _callerWindow.Icon
                End If
                _taskProgressWindow.CancellationTokenSource = New CancellationTokenSource
                _taskProgressWindow.Show()
            End If
        End Sub
        ''' <summary>
        ''' Closes only a window this task built; ForceClose is needed because the progress window
        ''' refuses ordinary closing.
        ''' </summary>
        Protected Overridable Sub Finish()
            If HideProgressWindow = False AndAlso ExistingProgress Is Nothing AndAlso _taskProgressWindow IsNot Nothing Then
                _taskProgressWindow.ForceClose()
            End If
        End Sub
        ''' <summary>
        ''' Receives already computed values; IsMultiProgress is read from the task at report time,
        ''' so the second bar's visibility follows the task's current setting.
        ''' </summary>
        Private Sub ShowProgress(taskProgress As TaskProgress)
            If HideProgressWindow = False AndAlso _taskProgressWindow IsNot Nothing Then
                _taskProgressWindow.Progress = taskProgress.Progress
                _taskProgressWindow.Status = taskProgress.Status
                _taskProgressWindow.SubProgress = taskProgress.SubProgress
                _taskProgressWindow.SubStatus = taskProgress.SubStatus
                _taskProgressWindow.IsMultiProgress = Me.IsMultiProgress
            End If
        End Sub

        ''' <summary>
        ''' When built by ReportProgress, the two numbers are percentages from 0 to 100 rather than
        ''' raw step counts.
        ''' </summary>
        Public Class TaskProgress
            Public Property Progress As Integer
            Public Property Status As String
            Public Property SubProgress As Integer
            Public Property SubStatus As String
            Public Sub New(progress As Integer, status As String, Optional subProgress As Integer = 0, Optional subStatus As String = "")
                _Progress = progress
                _Status = status
                _SubProgress = subProgress
                _SubStatus = subStatus
            End Sub
        End Class

        Private _status As String
        ''' <summary>
        ''' Setting either status string triggers a report even when no step has changed.
        ''' </summary>
        Protected Property Status As String
            Get
                Return _status
            End Get
            Set(value As String)
                _status = value
                ReportProgress()
            End Set
        End Property
        Private _subStatus As String
        Protected Property SubStatus As String
            Get
                Return _subStatus
            End Get
            Set(value As String)
                _subStatus = value
                ReportProgress()
            End Set
        End Property

        ''' <summary>
        ''' Defaults to 100, so each PerformStep counts as one percent until a subclass sets the
        ''' real total.
        ''' </summary>
        Private _maxNumberOfSteps As Long = 100
        Protected Property MaxNumberOfSteps As Long
            Get
                Return _maxNumberOfSteps
            End Get
            Set(value As Long)
                _maxNumberOfSteps = value
            End Set
        End Property
        Private _maxNumberOfSubSteps As Double = 100.0
        Protected Property MaxNumberOfSubSteps As Double
            Get
                Return _maxNumberOfSubSteps
            End Get
            Set(value As Double)
                _maxNumberOfSubSteps = value
            End Set
        End Property
        Private _currentProgress As Long = 0
        Public ReadOnly Property CurrentProgress As Long
            Get
                Return _currentProgress
            End Get
        End Property
        ''' <summary>
        ''' The count is clamped at MaxNumberOfSteps, so extra calls keep reporting 100 percent
        ''' instead of going past it.
        ''' </summary>
        Protected Sub PerformStep()
            Interlocked.Increment(_currentProgress)
            If _currentProgress > MaxNumberOfSteps Then
                _currentProgress = MaxNumberOfSteps
            End If
            ReportProgress()
        End Sub
        ''' <summary>
        ''' Sends the zero report directly rather than through ReportProgress, so it is delivered
        ''' even though the duplicate filter's last values are left unchanged.
        ''' </summary>
        Protected Sub ResetStep()
            _currentProgress = 0
            Progress.Report(New TaskProgress(0, Status, CInt(_currentSubProgress), _subStatus))
        End Sub
        Private _isMultiProgress As Boolean = False
        Protected Property IsMultiProgress As Boolean
            Get
                Return _isMultiProgress
            End Get
            Set(value As Boolean)
                _isMultiProgress = value
            End Set
        End Property
        Private _currentSubProgress As Double = 0
        Public ReadOnly Property CurrentSubProgress As Double
            Get
                Return _currentSubProgress
            End Get
        End Property
        ''' <summary>
        ''' Same clamping as PerformStep, applied to the second bar's counter.
        ''' </summary>
        Protected Sub PerformSubStep()
            _currentSubProgress += 1
            If _currentSubProgress > MaxNumberOfSubSteps Then
                _currentSubProgress = MaxNumberOfSubSteps
            End If
            ReportProgress()
        End Sub
        Protected Sub SetSubStep(value As Integer)
            _currentSubProgress = value
            If _currentSubProgress > MaxNumberOfSubSteps Then
                _currentSubProgress = MaxNumberOfSubSteps
            End If
            ReportProgress()
        End Sub
        ''' <summary>
        ''' Last values sent, used by ReportProgress to drop reports that would not change the
        ''' display; starting at -1 lets the first report through.
        ''' </summary>
        Private _lastPercentage As Integer = -1
        Private _lastSubPercentage As Integer = -1
        Private _lastStatus As String
        ''' <summary>
        ''' Example: 25 steps of 200 gives 25 / 200 * 100 = 12.5, and CInt rounds half to even, so
        ''' 12 is sent; a maximum of 0 is replaced by 100 as divisor. A report goes out only if the
        ''' main percentage, the sub-percentage or Status differs from the last one sent, so a
        ''' SubStatus change alone with equal numbers is dropped.
        ''' </summary>
        Private Sub ReportProgress()
            Dim ptc As Integer
            ptc = CInt(_currentProgress / If(MaxNumberOfSteps <> 0, MaxNumberOfSteps, 100) * 100)

            Dim subPtc As Integer
            subPtc = CInt(_currentSubProgress / If(MaxNumberOfSubSteps <> 0, MaxNumberOfSubSteps, 100) * 100)

            If ptc <> _lastPercentage OrElse subPtc <> _lastSubPercentage OrElse _lastStatus <> Status Then
                _lastPercentage = ptc
                _lastSubPercentage = subPtc
                _lastStatus = Status
                Progress.Report(New TaskProgress(ptc, Status, subPtc, _subStatus))
            End If
        End Sub
        Protected Sub ResetSubStep()
            _currentSubProgress = 0
            ReportProgress()
        End Sub
        ''' <summary>
        ''' Forces the main count to its maximum; the progress window turns its bar indeterminate
        ''' when the reported value equals the bar's Maximum.
        ''' </summary>
        Protected Sub SetIndeterminate()
            _currentProgress = MaxNumberOfSteps
            ReportProgress()
        End Sub

        ''' <summary>
        ''' Calls from other threads are redirected onto the UI thread; pre-checks and validation
        ''' run there, and only ExecuteProcessAsync moves to the thread pool.
        ''' </summary>
        Public Async Function Execute() As Task
            'Certains traitements sont exécutés dans le main thread (ex : inject)
            If Application.Current.Dispatcher.CheckAccess() = False Then
                ' Runs again on the UI thread and awaits the Task that Execute returns there, so
                ' the caller still waits for the whole job.
                Await Application.Current.Dispatcher.Invoke(Function() Execute())
            Else
                ' Validation runs before any window is shown, so a failing check throws with no
                ' progress window open; Initialize runs after the window exists, so it can already
                ' report.
                Try
                    ' The main window stays free to close; any other caller window has its Closing
                    ' cancelled until Finally removes the handler.
                    If Application.MainWindow.Equals(Me.CallerWindow) = False Then
                        AddHandler Me.CallerWindow.Closing, AddressOf CallerWindow_Closing
                    End If
                    Await Me.BeforeValidation
                    Await Me.ValidateAsync()
                    Me.Validate()
                    BuildAndShowProgressWindow()
                    Await Me.Initialize()
                    ' Task.Run unwraps the returned Task, so this awaits the whole asynchronous
                    ' process, not only its start.
                    Await Task.Run(Function() ExecuteProcessAsync())
                Catch ex As Exception
                    ' Subclass cleanup runs first, then Capture(...).Throw rethrows the same
                    ' exception with its original stack trace; Finally still closes the window
                    ' afterwards.
                    CleanUpAfterException()
                    ExceptionDispatchInfo.Capture(ex).Throw()
                Finally
                    Me.Finish()
                    If Application.MainWindow.Equals(Me.CallerWindow) = False Then
                        RemoveHandler Me.CallerWindow.Closing, AddressOf CallerWindow_Closing
                    End If
                End Try
            End If
        End Function
    End Class
End Namespace
