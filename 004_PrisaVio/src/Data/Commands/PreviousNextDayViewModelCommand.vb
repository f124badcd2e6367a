' Moves the current day one step backward or forward within DataViewModel.DayViewModels, in the
' direction fixed by the Mode passed at construction. CanExecute is re-queried whenever the day
' list or the current day changes.
Imports System.Windows.Input

Namespace Data.Commands
    Friend Class PreviousNextDayViewModelCommand
        Implements System.Windows.Input.ICommand
        Public Enum Mode
            Previous = 0
            [Next] = 1
        End Enum

        Private WithEvents _dataViewModel As DataViewModel
        Private ReadOnly _mode As Mode

        Public Sub New(dataViewModel As DataViewModel, mode As Mode)
            _dataViewModel = dataViewModel
            _mode = mode
        End Sub

        Private Sub DataViewModel_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _dataViewModel.PropertyChanged
            If {NameOf(_dataViewModel.DayViewModels), NameOf(_dataViewModel.CurrentDayViewModel)}.Contains(e.PropertyName) Then
                RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
            End If
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            ' IndexOf gives -1 when the current day is not in the list; both directions then land
            ' on index 0.
            Dim i As Integer = _dataViewModel.DayViewModels.IndexOf(_dataViewModel.CurrentDayViewModel)
            If _mode = Mode.Previous Then
                ' The index is clamped at both ends; for example, with seven days at index 6, Next
                ' keeps index 6 rather than going out of range.
                i = Math.Max(0, i - 1)
            ElseIf _mode = Mode.Next Then
                i = Math.Min(_dataViewModel.DayViewModels.Count - 1, i + 1)
            Else
                Throw New NotSupportedException
            End If
            _dataViewModel.CurrentDayViewModel = _dataViewModel.DayViewModels(i)
        End Sub

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Dim i As Integer = _dataViewModel.DayViewModels.IndexOf(_dataViewModel.CurrentDayViewModel)

            If _mode = Mode.Previous Then
                Return i > 0
            ElseIf _mode = Mode.Next Then
                ' With an empty list the index is -1 and this compares -1 < -1, so Next is
                ' disabled.
                Return i < _dataViewModel.DayViewModels.Count - 1
            Else
                Throw New NotSupportedException
            End If
        End Function

    End Class

End Namespace
