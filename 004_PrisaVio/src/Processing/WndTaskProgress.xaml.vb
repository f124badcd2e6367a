' Code-behind of the window that shows one or two progress bars with status text for a
' ProcessingTask, plus a Cancel button tied to a cancellation source. The user cannot close it:
' every close request is cancelled unless it comes through ForceClose, which ProcessingTask calls
' when the job ends.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows

Namespace Processing
    Public Class WndTaskProgress
        Private _isMultiProgress As Boolean
        ''' <summary>
        ''' Shows or collapses the second bar and its label together.
        ''' </summary>
        Public Property IsMultiProgress As Boolean
            Get
                Return _isMultiProgress
            End Get
            Set(value As Boolean)
                _isMultiProgress = value
                progressBar2.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
                lblOperation2.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            End Set
        End Property
        ''' <summary>
        ''' Zero clears the indeterminate state and a value equal to Maximum turns the bar
        ''' indeterminate; any value in between leaves the previous state as it was.
        ''' </summary>
        Public Property Progress As Integer
            Get
                Return CInt(progressBar.Value)
            End Get
            Set(value As Integer)
                progressBar.Value = value
                If value = 0 Then
                    progressBar.IsIndeterminate = False
                ElseIf value = progressBar.Maximum Then
                    progressBar.IsIndeterminate = True
                End If
            End Set
        End Property
        ''' <summary>
        ''' Same indeterminate rules as Progress, applied to the second bar.
        ''' </summary>
        Public Property SubProgress As Integer
            Get
                Return CInt(progressBar2.Value)
            End Get
            Set(value As Integer)
                progressBar2.Value = value
                If value = 0 Then
                    progressBar2.IsIndeterminate = False
                ElseIf value = progressBar2.Maximum Then
                    progressBar2.IsIndeterminate = True
                End If
            End Set
        End Property
        Public Property Status As String
            Get
                Return txtOperation.Text
            End Get
            Set(ByVal value As String)
                txtOperation.Text = value
            End Set
        End Property
        Public Property SubStatus As String
            Get
                Return txtOperation2.Text
            End Get
            Set(ByVal value As String)
                txtOperation2.Text = value
            End Set
        End Property
        Public Property MaxNumberOfSteps As Double
            Get
                Return progressBar.Maximum
            End Get
            Set(value As Double)
                progressBar.Maximum = value
            End Set
        End Property
        Public Property MaxNumberOfSubSteps As Double
            Get
                Return progressBar2.Maximum
            End Get
            Set(value As Double)
                progressBar2.Maximum = value
            End Set
        End Property
        Private _cancellationTokenSource As CancellationTokenSource
        ''' <summary>
        ''' The Cancel button is enabled once a non-null source is assigned; assigning Nothing
        ''' leaves the button's state unchanged.
        ''' </summary>
        Public Property CancellationTokenSource As CancellationTokenSource
            Get
                Return _cancellationTokenSource
            End Get
            Set(value As CancellationTokenSource)
                _cancellationTokenSource = value
                If _cancellationTokenSource IsNot Nothing Then
                    btnAnnuler.IsEnabled = True
                End If
            End Set
        End Property
        Private _forceClose As Boolean = False
        ''' <summary>
        ''' The flag is set before Close so Window_Closing lets this close go through.
        ''' </summary>
        Public Sub ForceClose()
            _forceClose = True
            Me.Close()
        End Sub
        ''' <summary>
        ''' Cancels every close request not made through ForceClose, including the title-bar close
        ''' button.
        ''' </summary>
        Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
            If _forceClose = False Then
                e.Cancel = True
            End If
        End Sub
        ''' <summary>
        ''' Signals cancellation to whatever holds this source's token; the button is disabled so it
        ''' fires once, and the window stays open until the task ends and ForceClose is called.
        ''' </summary>
        Private Sub btnAnnuler_Click(sender As Object, e As RoutedEventArgs) Handles btnAnnuler.Click
            _cancellationTokenSource.Cancel()
            btnAnnuler.IsEnabled = False
        End Sub
    End Class
End Namespace
