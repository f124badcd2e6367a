' Lets the user edit the comment and approver of a statistics object through a clone that serves
' as the window's DataContext. The original object changes only when OK copies those two fields
' back to it.
Imports System.Windows
Imports EvneTia

Namespace Data.Day
''' <summary>
''' Logique d'interaction pour WndEditStatistics.xaml
''' </summary>
Public Class WndEditStatistics

    Private _originalStatistics As ValvobexLogStatistics
    Private WithEvents _editingStatistics As ValvobexLogStatistics

    Public Sub New(statistics As ValvobexLogStatistics)

        _originalStatistics = statistics
        ' Bindings edit this clone, so closing the window without OK leaves the original
        ' statistics unchanged.
        _editingStatistics = statistics.Clone()

        DataContext = _editingStatistics

        InitializeComponent()
    End Sub

#Region " Event handlers "

    Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)

        Try


            _originalStatistics.Comment = _editingStatistics.Comment
            _originalStatistics.ApprovedBy = _editingStatistics.ApprovedBy

            ' KeepEvents is only ever set to True here and never cleared, so emptying both fields
            ' does not reset it on the original.
            If (Not String.IsNullOrEmpty(_editingStatistics.Comment)) Then
                _originalStatistics.KeepEvents = True
            End If

            If (Not String.IsNullOrEmpty(_editingStatistics.ApprovedBy)) Then
                _originalStatistics.KeepEvents = True
            End If

            DialogResult = True
            Close()

        Catch ex As ApplicationException
            MessageBox.Show(Me, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Information)
        End Try

    End Sub

#End Region

End Class
End Namespace
