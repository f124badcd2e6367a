' Dialog code-behind that holds the event view models passed to its constructor, exposes the data
' grid's current selection, and closes with a true dialog result when OK is clicked.
Imports C1.WPF.DataGrid

Namespace Data
    Public Class WndChooseAttributes


        Public ReadOnly Property EventViewModels As List(Of ValvobexLogDatabaseEventViewModel)

        Public ReadOnly Property SelectedEventViewModel As ValvobexLogDatabaseEventViewModel
            Get
                Return dataGrid.SelectedItem
            End Get

        End Property

        Public Sub New(eventViewModels As List(Of ValvobexLogDatabaseEventViewModel))
            _EventViewModels = eventViewModels
            InitializeComponent()
        End Sub

        Private Sub BtnOK_OnClick(sender As Object, e As RoutedEventArgs)
            Me.DialogResult = True
            Me.Close()

        End Sub

    End Class
End Namespace
