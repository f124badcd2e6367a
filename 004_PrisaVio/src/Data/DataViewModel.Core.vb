Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports EvneTia
Imports EvneTia.SQLite
Imports PrisaVio.Data.Day

Namespace Data
''' <summary>
''' One machine's week in the data view: its days, their events and adjustments (grouped by date
''' for the grid), the day shown in the charts and the map, and the week commands.
''' </summary>
Partial Public Class DataViewModel
    Implements INotifyPropertyChanged

#Region "Attributes"

    Public ReadOnly Property Window As Window
    Public ReadOnly Property Machine As LogMachine
    Public ReadOnly Property DbMachine As DbMachine
    Public ReadOnly Property WeekViewModel As WeekViewModel

    ''' <summary>
    ''' The days of the week that have data, in date order; empty until Refresh.
    ''' </summary>
    Public ReadOnly Property DayViewModels As List(Of DayViewModel) = New List(Of DayViewModel)

    ''' <summary>
    ''' Every event and adjustment of the week, grouped by Date for the grid's day rows.
    ''' </summary>
    Public ReadOnly Property ValvobexLogEventsView As ICollectionView

    Private _currentDayViewModel As DayViewModel
    Public Property CurrentDayViewModel As DayViewModel
        Get
            Return _currentDayViewModel
        End Get
        Set(value As DayViewModel)
            _currentDayViewModel = value
            RaisePropertyChanged(NameOf(CurrentDayViewModel))
        End Set
    End Property

    Private _customColumns As New List(Of CustomColumn)
    Public Property CustomColumns As List(Of CustomColumn)
        Get
            Return _customColumns
        End Get
        Set(value As List(Of CustomColumn))
            _customColumns = value
            RaisePropertyChanged(NameOf(CustomColumns))
        End Set
    End Property

    ''' <summary>
    ''' A week at final approval is read-only unless the settings unlock it.
    ''' </summary>
    Public ReadOnly Property CanUserEdit As Boolean
        Get
            Return WeekViewModel.DbWeekViewModel.Approbation <> DbWeekApprobation.[Final] OrElse My.Settings.IsMaxApprobationUnlocked
        End Get
    End Property

    ''' <summary>
    ''' A week goes to the portal once it has an approbation, and only with a portal account set.
    ''' </summary>
    Public ReadOnly Property CanExportToPortailVALVOBEX As Boolean
        Get
            Return WeekViewModel.DbWeekViewModel.Approbation <> DbWeekApprobation.NotApproved AndAlso Not String.IsNullOrEmpty(My.Settings.PortailVALVOBEXUsername)
        End Get
    End Property

    Public ReadOnly Property ExportToPortailVALVOBEXCommand As ICommand
    Public ReadOnly Property SetWeekApprobationCommand As ICommand
    Public ReadOnly Property SetWeekCommentCommand As ICommand
    Public ReadOnly Property ExportToExcelCommand As ICommand
    Public ReadOnly Property ExportPointsCommand As ICommand
    Public ReadOnly Property PreviousDayCommand As ICommand
    Public ReadOnly Property NextDayCommand As ICommand

#End Region

#Region "De/Constructor"

    Public Sub New(window As Window, machine As LogMachine, dbMachine As DbMachine, weekViewModel As WeekViewModel)
        Me.Window = window
        Me.Machine = machine
        Me.DbMachine = dbMachine
        Me.WeekViewModel = weekViewModel
        ExportToPortailVALVOBEXCommand = New Commands.ExportToPortailVALVOBEXCommand(Me)
        SetWeekApprobationCommand = New Commands.SetWeekApprobationCommand(Me)
        SetWeekCommentCommand = New Commands.SetWeekCommentCommand(Me)
        ExportToExcelCommand = New Commands.ExportToExcelCommand(Me)
        ExportPointsCommand = New Commands.ExportPointsCommand(Me)
        PreviousDayCommand = New Commands.PreviousNextDayViewModelCommand(Me, Commands.PreviousNextDayViewModelCommand.Mode.Previous)
        NextDayCommand = New Commands.PreviousNextDayViewModelCommand(Me, Commands.PreviousNextDayViewModelCommand.Mode.Next)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Reloads every day of the week from the database. The current day stays on the same date
    ''' when that date still has data, else it moves to the first day.
    ''' </summary>
    Public Async Function Refresh() As Task
        RaiseEvent Refreshing(Me, EventArgs.Empty)

        Dim flaggedTypes = (Await Database.Events.Query).Where(Function(e) e.IsFlagged).Select(Function(e) e.Name).ToList
        Dim customColumns = Await Database.CustomColumns.Query
        Dim dayViewModels As New List(Of DayViewModel)
        For Each logDay As Date In WeekViewModel.Days
            ' Days without imported data have no statistics and get no day.
            Dim statistics = Await Database.QueryStatistics(Machine, logDay)
            If statistics Is Nothing Then Continue For
            Dim lines = Await Database.QueryValvobexLogLinesAsync(Machine, logDay)
            Dim events As New List(Of ValvobexLogEventViewModel)
            ' An event's distance sums the lines strictly inside it; its type's flag comes from the
            ' event definitions.
            events.AddRange(Database.QueryValvobexLogEvents(Machine, logDay).Select(
                            Function(e) New ValvobexLogDatabaseEventViewModel(e, ValvobexLogStatistics.ComputeTotalDistance(lines.Where(Function(l) e.TimeStamp < l.TimeStamp AndAlso l.TimeStamp < e.TimeStamp.AddHours(e.EventIntervalAsDecimalHours))),
                                                                              flaggedTypes.Contains(e.EventType))))
            events.AddRange(Database.QueryValvobexLogEventAdjustments(Machine, logDay).Select(Function(a) New ValvobexLogTimeAdjustmentEventViewModel(a)))
            dayViewModels.Add(New DayViewModel(Machine, logDay, lines, events, statistics, Database.QueryValvobexLogWaypoints(Machine, logDay).ToList, Me))
        Next

        Dim currentDate = CurrentDayViewModel?.Date
        _DayViewModels = dayViewModels
        Dim view As New ListCollectionView(dayViewModels.SelectMany(Function(d) d.ValvobexLogEventViewModels).ToList)
        view.GroupDescriptions.Add(New PropertyGroupDescription(NameOf(ValvobexLogEventViewModel.Date)))
        _ValvobexLogEventsView = view
        ' Raised only when the columns changed, since the grid rebuilds them and saves their order.
        If Not customColumns.SequenceEqual(Me.CustomColumns) Then Me.CustomColumns = customColumns
        RaisePropertyChanged(NameOf(DayViewModels))
        RaisePropertyChanged(NameOf(ValvobexLogEventsView))
        CurrentDayViewModel = If(dayViewModels.FirstOrDefault(Function(d) d.Date = currentDate), dayViewModels.FirstOrDefault)

        RaiseEvent Refreshed(Me, EventArgs.Empty)
    End Function

    ''' <summary>
    ''' Sets the events paid (True) or unpaid (False); an excluded event is included again.
    ''' </summary>
    Public Async Function SetEventsApprobation(valvobexLogEventViewModels As List(Of ValvobexLogDatabaseEventViewModel), isApproved As Boolean) As Task
        For Each eventViewModel In valvobexLogEventViewModels
            eventViewModel.ValvobexLogEvent.IsExcluded = False
            eventViewModel.IsApproved = isApproved
        Next
        Await SaveEditedEvents(valvobexLogEventViewModels.Cast(Of ValvobexLogEventViewModel).ToList)
    End Function

    ''' <summary>
    ''' Shows the statistics from the start of the earliest event to the end of the latest.
    ''' </summary>
    Public Sub ShowEventsStatistics(valvobexLogEventViewModels As List(Of ValvobexLogDatabaseEventViewModel))
        Dim startTime = valvobexLogEventViewModels.Min(Function(e) e.TimeStamp.Value)
        Dim endTime = valvobexLogEventViewModels.Max(Function(e) e.TimeStamp.Value.AddHours(e.EventIntervalAsDecimalHours))
        Dim statisticsWindow As New WndValvobexLogEventStatistics(Machine, startTime, endTime) With {.Owner = Window}
        statisticsWindow.ShowDialog()
    End Sub

    Public Sub ValidateEvents()
        ValidateEvents(ValvobexLogEventsView.OfType(Of ValvobexLogDatabaseEventViewModel).Select(Function(e) e.ValvobexLogEvent).ToList, Window)
    End Sub

    ''' <summary>
    ''' Events that are neither excluded nor marked paid or unpaid need a decision: the user is
    ''' asked whether to go on anyway, and No cancels the caller's operation.
    ''' </summary>
    Public Shared Sub ValidateEvents(events As List(Of ValvobexLogEvent), window As Window)
        Dim undecidedCount = events.Where(Function(e) Not e.IsExcluded AndAlso e.IsApproved Is Nothing).Count
        If undecidedCount > 0 AndAlso MessageBox.Show(window, $"{undecidedCount} événement(s) ne sont ni payés ni non payés. Voulez-vous continuer?", window.Title, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
            Throw New OperationCanceledException
        End If
    End Sub

    Private Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Event Refreshing As EventHandler
    Public Event Refreshed As EventHandler

End Class
End Namespace
