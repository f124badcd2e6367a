Imports System.ComponentModel
Imports System.Windows
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.WPF

Namespace Data
    ''' <summary>
    ''' Shows the raw log lines stored for one machine and day.
    ''' </summary>
    Public Class WndRawData
        Inherits DialogWindow
        Implements INotifyPropertyChanged

        Private ReadOnly _machine As LogMachine
        Private ReadOnly _day As Date

        ''' <summary>
        ''' Filled only once the window has loaded; bindings see it through the PropertyChanged
        ''' raised right after.
        ''' </summary>
        Public Property Lines As List(Of ValvobexLogLine)

        Public Sub New(machine As LogMachine, day As Date)
            _machine = machine
            _day = day
            ' The title names the machine and the day, with the day written year-month-day.
            Title = $"{machine.Name} - {day:yyyy-MM-dd}"

            InitializeComponent()
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Nothing awaits an Async Sub, so a failed query is shown here rather than lost.
        ''' </summary>
        Private Async Sub WndRawData_OnLoaded(sender As Object, e As RoutedEventArgs)
            Try
                ' The window is already on screen while this query runs, so the list stays empty
                ' until it returns.
                Lines = Await Database.QueryValvobexLogLinesAsync(_machine, _day)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Lines)))
            Catch ex As Exception
                WndUnexpectedException.Show(ex, Me)
            End Try
        End Sub

        Private Sub BtnClose_OnClick(sender As Object, e As RoutedEventArgs)
            Close()
        End Sub
    End Class
End Namespace
