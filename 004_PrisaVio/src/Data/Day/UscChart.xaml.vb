' Shows one machine's day as a chart with a grid of log events, and turns chart gestures into
' selection and map highlighting on the day's view model. The constructors copy values from a
' DayViewModel into dependency properties, then trim the grid to the exported columns and append
' custom columns. Two callbacks forward Marks and BatteryEvents straight to ChartControl. Handlers
' keep _currentDayViewModel in step with the DataContext, and most event handlers do nothing while
' it is Nothing. Context menu handlers refresh check marks and per-column entries, and
' ExportImageCommand renders the chart to a chosen image file.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports C1.WPF.DataGrid
Imports Microsoft.Win32
Imports EvneTia

Namespace Data.Day
Public Class UscChart
    Implements INotifyPropertyChanged
#Region "Dependency properties"
    ''' <summary>
    ''' An empty PropertyMetadata gives the Boolean default of False, so the control is not
    ''' interactive unless this is set.
    ''' </summary>
    Public Shared ReadOnly IsInteractiveProperty As DependencyProperty = DependencyProperty.Register("IsInteractive", GetType(Boolean), GetType(UscChart), New PropertyMetadata())
    Public Property IsInteractive As Boolean
        Get
            Return CBool(GetValue(IsInteractiveProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsInteractiveProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ShowSummaryTableProperty As DependencyProperty = DependencyProperty.Register("ShowSummaryTable", GetType(Boolean), GetType(UscChart), New PropertyMetadata(Nothing))
    Public Property ShowSummaryTable As Boolean
        Get
            Return DirectCast(GetValue(ShowSummaryTableProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ShowSummaryTableProperty, value)
        End Set
    End Property

    Public Shared ReadOnly MachineProperty As DependencyProperty = DependencyProperty.Register("Machine", GetType(LogMachine), GetType(UscChart), New PropertyMetadata(Nothing))
    Public Property Machine As LogMachine
        Get
            Return DirectCast(GetValue(MachineProperty), LogMachine)
        End Get
        Set(ByVal value As LogMachine)
            SetValue(MachineProperty, value)
        End Set
    End Property

    Public Shared ReadOnly DateProperty As DependencyProperty = DependencyProperty.Register("Date", GetType(Date?), GetType(UscChart), New PropertyMetadata(Nothing))
    Public Property [Date] As Date?
        Get
            Return DirectCast(GetValue(DateProperty), Date?)
        End Get
        Set(ByVal value As Date?)
            SetValue(DateProperty, value)
        End Set
    End Property

    Public Shared ReadOnly StartTimeProperty As DependencyProperty = DependencyProperty.Register("StartTime", GetType(Date?), GetType(UscChart), New PropertyMetadata(Nothing))
    Public Property StartTime As Date?
        Get
            Return DirectCast(GetValue(StartTimeProperty), Date?)
        End Get
        Set(ByVal value As Date?)
            SetValue(StartTimeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly EndTimeProperty As DependencyProperty = DependencyProperty.Register("EndTime", GetType(Date?), GetType(UscChart), New PropertyMetadata(Nothing))
    Public Property EndTime As Date?
        Get
            Return DirectCast(GetValue(EndTimeProperty), Date?)
        End Get
        Set(ByVal value As Date?)
            SetValue(EndTimeProperty, value)
        End Set
    End Property

    Public Shared ReadOnly TotalTimeProperty As DependencyProperty = DependencyProperty.Register("TotalTime", GetType(TimeSpan?), GetType(UscChart), New PropertyMetadata(Nothing))
    Public Property TotalTime As TimeSpan?
        Get
            Return DirectCast(GetValue(TotalTimeProperty), TimeSpan?)
        End Get
        Set(ByVal value As TimeSpan?)
            SetValue(TotalTimeProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Every change, including a reset to Nothing, is passed on to ChartControl.Marks, so the chart
    ''' tracks this property without a separate binding.
    ''' </summary>
    Public Shared ReadOnly MarksProperty As DependencyProperty = DependencyProperty.Register("Marks", GetType(List(Of Mark)), GetType(UscChart), New PropertyMetadata(Sub(o, args)
                                                                                                                                                                    Dim uscChart = DirectCast(o, UscChart)
                                                                                                                                                                    uscChart.ChartControl.Marks = DirectCast(args.NewValue, List(Of Mark))
                                                                                                                                                                End Sub))
    Public Property Marks As List(Of Mark)
        Get
            Return DirectCast(GetValue(MarksProperty), List(Of Mark))
        End Get
        Set(ByVal value As List(Of Mark))
            SetValue(MarksProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Works like the Marks callback: each new value is assigned to ChartControl.BatteryEvents as
    ''' soon as it changes.
    ''' </summary>
    Public Shared ReadOnly BatteryEventsProperty As DependencyProperty = DependencyProperty.Register("BatteryEvents", GetType(List(Of BatteryEvent)), GetType(UscChart), New PropertyMetadata(Sub(o, args)
                                                                                                                                                                                            Dim uscChart = DirectCast(o, UscChart)
                                                                                                                                                                                            uscChart.ChartControl.BatteryEvents = DirectCast(args.NewValue, List(Of BatteryEvent))
                                                                                                                                                                                        End Sub))
    Public Property BatteryEvents As List(Of BatteryEvent)
        Get
            Return DirectCast(GetValue(BatteryEventsProperty), List(Of BatteryEvent))
        End Get
        Set(ByVal value As List(Of BatteryEvent))
            SetValue(BatteryEventsProperty, value)
        End Set
    End Property

    Public Shared ReadOnly CommentProperty As DependencyProperty = DependencyProperty.Register("Comment", GetType(String), GetType(UscChart), New PropertyMetadata(Nothing))
    Public Property Comment As String
        Get
            Return DirectCast(GetValue(CommentProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(CommentProperty, value)
        End Set
    End Property

    Public Shared ReadOnly ApprovedByProperty As DependencyProperty = DependencyProperty.Register("ApprovedBy", GetType(String), GetType(UscChart), New PropertyMetadata(Nothing))
    Public Property ApprovedBy As String
        Get
            Return DirectCast(GetValue(ApprovedByProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(ApprovedByProperty, value)
        End Set
    End Property

    Public Shared ReadOnly HourRangeContextMenuProperty As DependencyProperty = DependencyProperty.Register("HourRangeContextMenu", GetType(ContextMenu), GetType(UscChart), New PropertyMetadata(Nothing))
    Public Property HourRangeContextMenu As ContextMenu
        Get
            Return DirectCast(GetValue(HourRangeContextMenuProperty), ContextMenu)
        End Get
        Set(ByVal value As ContextMenu)
            SetValue(HourRangeContextMenuProperty, value)
        End Set
    End Property

    Public Shared ReadOnly GeneralContextMenuProperty As DependencyProperty = DependencyProperty.Register("GeneralContextMenu", GetType(ContextMenu), GetType(UscChart), New PropertyMetadata(Nothing))
    Public Property GeneralContextMenu As ContextMenu
        Get
            Return DirectCast(GetValue(GeneralContextMenuProperty), ContextMenu)
        End Get
        Set(ByVal value As ContextMenu)
            SetValue(GeneralContextMenuProperty, value)
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Filtering uses deferred Where, so each enumeration reflects the approbation at that moment;
    ''' with no DataContext the result is Nothing rather than an empty sequence.
    ''' </summary>
    Public ReadOnly Property ValvobexLogEventViewModels As IEnumerable(Of ValvobexLogEventViewModel)
        Get
            Dim viewModel As DayViewModel = Me.DataContext
            Return viewModel?.ValvobexLogEventViewModels.Where(Function(e) e.Approbation <> ValvobexLogEventViewModel.ApprobationValues.Excluded)
        End Get
    End Property

    ''' <summary>
    ''' Set only in the DataContextChanged handler; the chart, mouse and menu handlers check it for
    ''' Nothing before touching the view model.
    ''' </summary>
    Private WithEvents _currentDayViewModel As DayViewModel

    ''' <summary>
    ''' One converter instance serves every custom column binding; the ConverterParameter on each
    ''' binding tells it which column to read.
    ''' </summary>
    Private _customColumnValueConverter As New UscData.CustomColumnValueConverter

    Public Sub New()
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' These values are assigned once, not bound, so a later replacement of a value on the view
    ''' model does not reach these properties.
    ''' </summary>
    Public Sub New(dayViewModel As DayViewModel)
        Me.New()

        Me.DataContext = dayViewModel

        Me.Machine = dayViewModel.Machine
        Me.Date = dayViewModel.Date

        Me.StartTime = dayViewModel.Statistics.CalculatedStartTime
        Me.EndTime = dayViewModel.Statistics.CalculatedEndTime
        Me.Marks = dayViewModel.Marks
        Me.BatteryEvents = dayViewModel.BatteryEvents
        Me.Comment = dayViewModel.Statistics.Comment
        Me.ApprovedBy = dayViewModel.Statistics.ApprovedBy

        'Remove unexported columns
        For Each col In Me.dataGrid.Columns.ToList()
            ' The loop runs over a ToList snapshot so columns can be removed during it; a column
            ' stays only when its Tag is listed in the ExportedColumns setting.
            If Not My.Settings.ExportedColumns.Contains(col.Tag) Then
                Me.dataGrid.Columns.Remove(col)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Custom columns are added after the base constructor has filtered the grid, so they keep
    ''' their "custom" tag and are never removed by the ExportedColumns check.
    ''' </summary>
    Public Sub New(dayViewModel As DayViewModel, customColumns As List(Of CustomColumn))
        Me.New(dayViewModel)
        For Each customColumn In customColumns
            Dim binding As New Binding
            binding.Converter = _customColumnValueConverter
            binding.ConverterParameter = customColumn

            ' Each custom type maps to one grid column kind; any other type throws
            ' NotSupportedException and construction fails.
            Select Case customColumn.Type
                Case CustomColumn.CustomColumnType.Text
                    Me.dataGrid.Columns.Add(New C1.WPF.DataGrid.DataGridTextColumn() _
                    With {.Header = customColumn.Name, .Name = customColumn.Name, .Tag = "custom", .Binding = binding})
                Case CustomColumn.CustomColumnType.Numeric
                    Me.dataGrid.Columns.Add(New DataGridNumericColumn() _
                    With {.Header = customColumn.Name, .Name = customColumn.Name, .Tag = "custom", .Binding = binding})
                ' AllowNull False keeps the checkbox two-state, with no indeterminate state.
                Case CustomColumn.CustomColumnType.Boolean
                    Me.dataGrid.Columns.Add(New C1.WPF.DataGrid.DataGridCheckBoxColumn() _
                    With {.Header = customColumn.Name, .Name = customColumn.Name, .Tag = "custom", .Binding = binding, .AllowNull = False})
                Case Else
                    Throw New NotSupportedException
            End Select
        Next
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Chart hours are fractional hours from the start of the day, and AddHours on the day's date
    ''' turns them into times, so 13.5 becomes 13:30 on that date.
    ''' </summary>
    Private Sub ChartControl_OnOnHourRangeSelected(sender As Object, e As HourRangeSelectedEventArgs)
        Dim currentDay = _currentDayViewModel?.Date

        If Not currentDay Is Nothing Then
            Dim dateFrom As Date
            Dim dateTo As Date

            ' With Shift held and a selection present, the new range is merged with the span of
            ' the events already selected.
            If ((Keyboard.IsKeyDown(Key.LeftShift) Or Keyboard.IsKeyDown(Key.RightShift)) AndAlso DirectCast(Me.DataContext, DayViewModel).SelectedValvobexLogDatabaseEventViewModels.Any()) Then
                Dim eventsList = DirectCast(Me.DataContext, DayViewModel).SelectedValvobexLogDatabaseEventViewModels
                ' Each selected event needs a TimeStamp here; ordering by it gives the earliest
                ' first and the latest last.
                Dim eventsListOrdered = (eventsList.OrderBy(Function(gsflogEvent) gsflogEvent.TimeStamp.Value))
                Dim startHour = eventsListOrdered.First.TimeStamp.Value.ToDecimalHours()
                ' The last event's own interval is added so its whole duration is covered: events
                ' at 8.0 and 10.5 with a 0.25 interval span 8.0 to 10.75, and a drag over 12 to 13
                ' then widens the range to 8.0 to 13.0.
                Dim endHour = eventsListOrdered.Last.TimeStamp.Value.ToDecimalHours() + eventsListOrdered.Last.EventIntervalAsDecimalHours

                Dim hourRangeStart = Math.Min(startHour, e.StartHour)
                Dim hourRangeEnd = Math.Max(endHour, e.EndHour)

                dateFrom = _currentDayViewModel.Date.AddHours(hourRangeStart)
                dateTo = _currentDayViewModel.Date.AddHours(hourRangeEnd)
            Else
                dateFrom = _currentDayViewModel.Date.AddHours(e.StartHour)
                dateTo = _currentDayViewModel.Date.AddHours(e.EndHour)
            End If

            ' Selection is skipped only for a right-click that touches an event already selected,
            ' so a right-click inside the current selection keeps it for the context menu;
            ' left-clicks always reselect.
            If Not (_currentDayViewModel.ValvobexLogDatabaseEventViewModels.Any(Function(gsflogEvent) gsflogEvent.IsSelected AndAlso gsflogEvent.Overlaps(dateFrom, dateTo))) OrElse Not e.IsRightClick Then
                _currentDayViewModel.SelectByTime(dateFrom, dateTo)
            End If
        End If
    End Sub

    Private Sub ChartControl_OnHourMouseOver(sender As Object, e As HourMouseOverEventArgs)
        If _currentDayViewModel IsNot Nothing Then
            ' A hover with no hour value clears the map highlight.
            If Not e.Hour.HasValue Then
                _currentDayViewModel.MapMarkerHighlight = Nothing
                Return
            End If
            ' Picks the marker whose time is nearest to the pointer in decimal hours; with no
            ' markers FirstOrDefault gives Nothing.
            Dim marker = _currentDayViewModel.MapMarkers.OrderBy(Function(m) Math.Abs(m.TimeStamp.ToDecimalHours - e.Hour.Value)).FirstOrDefault
            'If we hover more than 6 min away from existing point we don't set the highlighted point
            If marker Is Nothing OrElse Math.Abs(marker.TimeStamp.ToDecimalHours - e.Hour.Value) > 0.1 Then
                _currentDayViewModel.MapMarkerHighlight = Nothing
            Else
                ' The highlight is a new MapMarker built from the nearest marker's coordinates and
                ' timestamp, not the marker object itself.
                _currentDayViewModel.MapMarkerHighlight = New Map.MapMarker(marker.XCoord, marker.YCoord, marker.TimeStamp, False)
            End If
        End If
    End Sub

    Public Event OnRefreshed As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Raises the chart's refresh again with this control as the sender, so listeners outside do
    ''' not have to reach ChartControl.
    ''' </summary>
    Private Sub ChartControl_OnOnRefreshed(sender As Object, e As EventArgs)
        RaiseEvent OnRefreshed(Me, e)
    End Sub

    Private Sub UIElement_OnMouseUp(sender As Object, e As MouseButtonEventArgs)
        ' Only a single left click clears the selection; double clicks and other buttons leave it
        ' as it is.
        If e.ClickCount = 1 AndAlso e.ChangedButton = MouseButton.Left Then
            _currentDayViewModel?.Unselect()
        End If
    End Sub

    Private Sub UscChart_OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' Any DataContext that is not a DayViewModel clears the field, which turns the chart and
        ' menu handlers into no-ops.
        If TypeOf Me.DataContext Is DayViewModel Then
            _currentDayViewModel = Me.DataContext
        Else
            _currentDayViewModel = Nothing
        End If
        ' The summary table reads ValvobexLogEventViewModels, which follows the DataContext.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ValvobexLogEventViewModels)))
    End Sub


    Private Sub UIElement_OnMouseMove(sender As Object, e As MouseEventArgs)
        ' Marking the move handled stops it from bubbling further up the element tree.
        e.Handled = True
    End Sub

    Private Sub FrameworkElement_OnLoaded(sender As Object, e As RoutedEventArgs)
        ' A context menu's items do not inherit the DataContext from the control, so the view
        ' model is given to the item when it loads.
        DirectCast(sender, MenuItem).DataContext = Me.DataContext
    End Sub


    Private Sub MenuItemExport_OnLoaded(sender As Object, e As RoutedEventArgs)
        ' The export item gets the control itself so it can reach ExportImageCommand, which lives
        ' here and not on the view model.
        DirectCast(sender, MenuItem).DataContext = Me
    End Sub

    Private Sub DatabaseEventContextMenu_OnIsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' Runs only when the menu is becoming visible. Each approbation item is checked when every
        ' selected event has that value; with nothing selected, All returns True and all three are
        ' checked.
        If Not e.NewValue = False AndAlso _currentDayViewModel IsNot Nothing Then
            Dim menu = DirectCast(sender, ContextMenu)
            Dim selectedItems = _currentDayViewModel.SelectedValvobexLogDatabaseEventViewModels
            ' Single needs exactly one item with each of these names in the menu; if one is
            ' missing or repeated it throws.
            Dim menuPaid = menu.Items.OfType(Of MenuItem).Single(Function(menuItem) menuItem.Name = "menuPaid")
            menuPaid.IsChecked = selectedItems.All(Function(eventViewModel) eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Paid)

            Dim menuUnpaid = menu.Items.OfType(Of MenuItem).Single(Function(menuItem) menuItem.Name = "menuUnpaid")
            menuUnpaid.IsChecked = selectedItems.All(Function(eventViewModel) eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Unpaid)

            Dim menuExcluded = menu.Items.OfType(Of MenuItem).Single(Function(menuItem) menuItem.Name = "menuExcluded")
            menuExcluded.IsChecked = selectedItems.All(Function(eventViewModel) eventViewModel.Approbation = ValvobexLogEventViewModel.ApprobationValues.Excluded)
        End If

    End Sub

    ''' <summary>
    ''' Rebuilt on every load: entries tagged "custom" from the last load are removed first, so
    ''' columns added or removed since then are reflected without duplicates.
    ''' </summary>
    Private Sub DatabaseEventContextMenu_OnLoaded(sender As Object, e As RoutedEventArgs)
        Dim menu = DirectCast(sender, ContextMenu)

        'Remove previous items
        For Each item In menu.Items.OfType(Of MenuItem).Where(Function(m) m.Tag = "custom").ToList
            menu.Items.Remove(item)
        Next

        'Add new items
        Dim dataViewModel = Me._currentDayViewModel?.DataViewModel
        If dataViewModel IsNot Nothing Then
            ' Custom entries go right after the item tagged "menuItemComment"; if that item is at
            ' index 3, two columns land at 4 and 5, in the order of CustomColumns.
            Dim index = menu.Items.IndexOf(menu.Items.OfType(Of MenuItem).Single(Function(i) i.Tag = "menuItemComment")) + 1

            For Each customColumn In dataViewModel.CustomColumns
                Dim menuItem = New MenuItem() With {.Header = customColumn.Name, .Tag = "custom"}
                ' Each entry runs the view model's edit command with its column as the parameter,
                ' so one command serves every custom column.
                menuItem.Command = _currentDayViewModel.EditSelectedEventsCustomColumnCommand
                menuItem.CommandParameter = customColumn
                AddHandler menuItem.Click, Sub()
                                           End Sub
                menu.Items.Insert(index, menuItem)
                index += 1
            Next
        End If
    End Sub


    ''' <summary>
    ''' Created once per control and holding a reference to it, so Execute reads the control's
    ''' current view model at the moment it runs.
    ''' </summary>
    Public ReadOnly Property ExportImageCommand As ICommand = New ExportImageCommandInner(Me)

    Public Class ExportImageCommandInner
        Implements ICommand
        Private ReadOnly _uscChart As UscChart

        Public Sub New(uscChart As UscChart)
            _uscChart = uscChart
        End Sub

        Public Event CanExecuteChanged(sender As Object, e As EventArgs) Implements ICommand.CanExecuteChanged

        ''' <summary>
        ''' Returns True unconditionally, so whether there is anything to export is checked only
        ''' inside Execute.
        ''' </summary>
        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return True
        End Function

        ''' <summary>
        ''' Because this is Async Sub, all errors are caught here. An ApplicationException is shown
        ''' as an information message, and any other exception opens the unexpected-error window.
        ''' </summary>
        Public Async Sub Execute(parameter As Object) Implements ICommand.Execute
            Try
                ' With no DataViewModel there are no custom columns to pass to the renderer, so
                ' nothing happens and no dialog is shown.
                If _uscChart._currentDayViewModel?.DataViewModel Is Nothing Then Return
                Dim d = New SaveFileDialog()
                d.Filter = My.Resources.FichierPNGPngPngFichierJPEGJpgJpg

                ' Cancelling the dialog ends the export without writing anything.
                If Not d.ShowDialog(Application.MainWindow) Then Return

                ' An existing file is deleted before rendering; if that fails, for example because
                ' the file is locked, the user sees a localized message instead of a raw error.
                If IO.File.Exists(d.FileName) Then
                    Try
                        IO.File.Delete(d.FileName)
                    Catch ex As Exception
                        Throw New ApplicationException(My.Resources.UnableToReplaceExistingFile)
                    End Try
                End If

                ' Machine, date and custom columns come from the current view model, not from this
                ' control's dependency properties.
                Await Report.ReportManager.RenderChart(d.FileName, _uscChart._currentDayViewModel.Machine, _uscChart._currentDayViewModel.Date, _uscChart._currentDayViewModel.DataViewModel.CustomColumns)
            Catch ex As ApplicationException
                MessageBox.Show(Application.MainWindow, ex.Message, Application.MainWindow.Title, MessageBoxButton.OK, MessageBoxImage.Information)
            Catch ex As Exception
                WndUnexpectedException.Show(ex, Application.MainWindow)
            End Try
        End Sub
    End Class
End Class
End Namespace
