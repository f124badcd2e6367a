' Builds Excel reports from logged machine data. The weekly export gathers events, time
' adjustments and daily statistics for each machine and day of a week, along with stored weeks,
' custom columns and worksites. It renders one chart per machine and day into a temporary PNG,
' then passes everything to Excel.ExportData with a template path. The raw export pairs each event
' and adjustment with its matching stored week and writes through the raw template. Chart
' rendering lays out a WPF chart off-screen and encodes a 300 dpi bitmap; a day with no lines or
' no events yields no chart.
Imports System.Windows
Imports System.Windows.Threading
Imports EvneTia
Imports EvneTia.SQLite
Imports System.Windows.Media.Imaging
Imports PrisaVio.Data

Namespace Report
    Public Class ReportManager
        ''' <summary>
        ''' The two plain names serve the weekly report and the two "_DB" names serve the raw
        ''' export; each has a French and an English variant.
        ''' </summary>
        Private Const FRENCH_TEMPLATE_NAME = "template.xlsx"
        Private Const ENGLISH_TEMPLATE_NAME = "template_en.xlsx"
        Private Const RAW_FRENCH_TEMPLATE_NAME = "template_DB.xlsx"
        Private Const RAW_ENGLISH_TEMPLATE_NAME = "template_en_DB.xlsx"

        ''' <summary>
        ''' All four default template paths resolve inside the Data subfolder of
        ''' File.ApplicationPath.
        ''' </summary>
        Private Shared ReadOnly Property DefaultTemplateFolder As String
            Get
                Return IO.Path.Combine(File.ApplicationPath, "Data")
            End Get
        End Property

        Private Shared ReadOnly Property DefaultFrenchTemplatePath As String
            Get
                Return IO.Path.Combine(DefaultTemplateFolder, FRENCH_TEMPLATE_NAME)
            End Get
        End Property

        Private Shared ReadOnly Property DefaultEnglishTemplatePath As String
            Get
                Return IO.Path.Combine(DefaultTemplateFolder, ENGLISH_TEMPLATE_NAME)
            End Get
        End Property

        Private Shared ReadOnly Property DefaultRawFrenchTemplatePath As String
            Get
                Return IO.Path.Combine(DefaultTemplateFolder, RAW_FRENCH_TEMPLATE_NAME)
            End Get
        End Property

        Private Shared ReadOnly Property DefaultRawEnglishTemplatePath As String
            Get
                Return IO.Path.Combine(DefaultTemplateFolder, RAW_ENGLISH_TEMPLATE_NAME)
            End Get
        End Property

        ''' <summary>
        ''' My.Settings.Language is read on every access, so a language change takes effect at the
        ''' next export. Any language other than French or English throws NotSupportedException.
        ''' </summary>
        Public Shared ReadOnly Property DefaultTemplatePath As String
            Get
                If My.Settings.Language = Localization.Languages.French Then
                    Return DefaultFrenchTemplatePath
                ElseIf My.Settings.Language = Localization.Languages.English Then
                    Return DefaultEnglishTemplatePath
                Else
                    Throw New NotSupportedException
                End If
            End Get
        End Property

        ''' <summary>
        ''' Picks the raw template by the same language rule; ExportRawDataToExcel has no
        ''' custom-template option and always uses this path.
        ''' </summary>
        Public Shared ReadOnly Property DefaultRawTemplatePath As String
            Get
                If My.Settings.Language = Localization.Languages.French Then
                    Return DefaultRawFrenchTemplatePath
                ElseIf My.Settings.Language = Localization.Languages.English Then
                    Return DefaultRawEnglishTemplatePath
                Else
                    Throw New NotSupportedException
                End If
            End Get
        End Property

        ''' <summary>
        ''' Machines form the outer loop and days the inner one, so events, adjustments and stats
        ''' end up grouped by machine, then by day. Stats gets one entry per machine-day pair, e.g.
        ''' 3 machines over a 7-day week give 21 entries. The window is only handed to
        ''' DataViewModel.ValidateEvents.
        ''' </summary>
        Public Shared Async Function ExportToExcel(ByVal machines As List(Of LogMachine), ByVal week As LogWeek, ByVal outputPath As String, ByVal window As Window) As Task
            ' Get report data.
            Dim events As New List(Of ValvobexLogEvent)
            Dim adjustments As New List(Of ValvobexLogEventAdjustment)
            Dim stats As New List(Of ValvobexLogStatistics)

            For Each machine In machines
                For Each day As Date In week.Days
                    Dim dayEvents = Database.QueryValvobexLogEvents(machine, day).ToList
                    events.AddRange(dayEvents)
                    Dim dayAdjustments = Database.QueryValvobexLogEventAdjustments(machine, day).ToList
                    adjustments.AddRange(dayAdjustments)
                    ' Each day's statistics are awaited before the next day is queried, so the
                    ' queries run one after another.
                    Dim dayStats = Await (Database.QueryStatistics(machine, day))
                    stats.Add(dayStats)
                Next
            Next

            ' Validate events.
            DataViewModel.ValidateEvents(events, window)

            ' Get database-stored data.
            Dim dbMachines = Await Database.QueryDbMachines
            Dim machinesWeeks As New Dictionary(Of LogMachine, DbWeek)
            For Each machine In machines
                ' The year is the calendar year of week.Start, while the raw export derives it
                ' with LogWeek.GetYearFromDate. The two can differ for a week that crosses New
                ' Year. Both the year and the week number are the same for every machine in this
                ' loop.
                Dim year = week.Start.Year
                Dim weekNumber = LogWeek.GetWeekNumberFromDate(week.Start, My.Settings.FirstDayOfWeek, 0)
                ' The indexer overwrites, so a machine listed twice keeps a single stored week.
                machinesWeeks(machine) = Await Database.QueryDbWeek(machine, year, weekNumber)
            Next
            Dim serverColumns = Await Database.CustomColumns.Query
            ' Charts are rendered before the template is checked, so a missing custom template
            ' still leaves the rendered PNG files behind.
            Dim chartPaths = Await GetChartByMachines(machines, week, serverColumns)
            Dim templatePath As String
            ' A custom template is used only when the setting is on and the path is non-empty. If
            ' the setting is on but the file is missing, an ApplicationException carrying the
            ' localized message and the path is thrown before any Excel output is written.
            If My.Settings.UseCustomTemplate AndAlso Not String.IsNullOrEmpty(My.Settings.CustomTemplatePath) Then
                If Not IO.File.Exists(My.Settings.CustomTemplatePath) Then
                    Throw New ApplicationException($"{My.Resources.Resources.ImpossibleDeTrouverLeGabaritPersonnaliséÀLEmplacement}{vbCrLf}{My.Settings.CustomTemplatePath}")
                End If
                templatePath = My.Settings.CustomTemplatePath
            Else
                templatePath = DefaultTemplatePath
            End If

            Dim worksites = Await Database.Worksites.Query
            ' The week lookups above pass an offset of 0, while My.Settings.WeekNumberAjustment is
            ' forwarded here unchanged.
            Excel.ExportData(outputPath, templatePath, week, machinesWeeks, events, adjustments, serverColumns, dbMachines, stats, chartPaths, worksites, My.Settings.FirstDayOfWeek, My.Settings.WeekNumberAjustment)
        End Function

        ''' <summary>
        ''' machineDates maps each machine to the dates to export, and the dates need not be
        ''' contiguous. Every event and adjustment becomes a dictionary key whose value is its
        ''' stored week, or Nothing when no stored week matches.
        ''' </summary>
        Public Shared Async Function ExportRawDataToExcel(ByVal machineDates As Dictionary(Of LogMachine, IEnumerable(Of DateTime)), ByVal outputPath As String) As Task
            ' Get report data.
            Dim eventDbWeek As New Dictionary(Of ValvobexLogEvent, DbWeek)
            Dim adjustmentsDbWeek As New Dictionary(Of ValvobexLogEventAdjustment, DbWeek)
            Dim stats As New List(Of ValvobexLogStatistics)
            ' Unlike the other queries this one is not awaited; the same weeks value is searched
            ' for every event and adjustment below.
            Dim weeks = Database.QueryDbWeeks
            Dim customColumns = Await Database.CustomColumns.Query
            Dim dbMachines = Await Database.QueryDbMachines

            Dim worksites = Await Database.Worksites.Query

            For Each key In machineDates.Keys
                For Each d In machineDates(key)
                    Dim dayEvents = Database.QueryValvobexLogEvents(key, d).ToList
                    For Each evt In dayEvents
                        ' The week number and year come from the event's own timestamp using
                        ' FirstDayOfWeek with offset 0. A match needs machine ID, machine name,
                        ' year and week number all equal. Add throws if an equal event key is
                        ' already present, so events must not repeat across the requested machines
                        ' and dates.
                        Dim eventWeekNumber = LogWeek.GetWeekNumberFromDate(evt.TimeStamp, My.Settings.FirstDayOfWeek, 0)
                        Dim eventYear = LogWeek.GetYearFromDate(evt.TimeStamp, My.Settings.FirstDayOfWeek, 0)
                        eventDbWeek.Add(evt, weeks.FirstOrDefault(Function(w) w.Machine.ID = evt.MachineID AndAlso w.Machine.Name = evt.MachineName AndAlso w.Year = eventYear AndAlso w.WeekNumber = eventWeekNumber))
                    Next
                    Dim dayAdjustments = Database.QueryValvobexLogEventAdjustments(key, d).ToList
                    For Each adj In dayAdjustments
                        ' Adjustments are placed in a week by their Date rather than a timestamp,
                        ' using the same matching rule as events.
                        Dim adjWeekNumber = LogWeek.GetWeekNumberFromDate(adj.Date, My.Settings.FirstDayOfWeek, 0)
                        Dim adjYear = LogWeek.GetYearFromDate(adj.Date, My.Settings.FirstDayOfWeek, 0)
                        adjustmentsDbWeek.Add(adj, weeks.FirstOrDefault(Function(w) w.Machine.ID = adj.MachineID AndAlso w.Machine.Name = adj.MachineName AndAlso w.Year = adjYear AndAlso w.WeekNumber = adjWeekNumber))
                    Next
                    Dim dayStats = Await (Database.QueryStatistics(key, d))
                    stats.Add(dayStats)
                Next
            Next

            ' An unsupported language makes DefaultRawTemplatePath throw here, after all the data
            ' has already been queried.
            Excel.ExportRawData(outputPath,
                                DefaultRawTemplatePath,
                                eventDbWeek,
                                adjustmentsDbWeek,
                                customColumns,
                                dbMachines,
                                stats,
                                worksites,
                                My.Settings.FirstDayOfWeek,
                                My.Settings.WeekNumberAjustment)
        End Function

        ''' <summary>
        ''' Reserves a unique temporary .png path and returns it only when RenderChart reports
        ''' success; otherwise it returns Nothing.
        ''' </summary>
        Private Shared Async Function GetTempRender(ByVal machine As LogMachine, ByVal day As Date, ByVal customColumns As List(Of CustomColumn)) As Task(Of String)
            Dim tempFile = File.GetUniqueTempFile(".png")
            If Await RenderChart(tempFile, machine, day, customColumns) Then
                Return tempFile
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Renders one chart per machine for a single operator. Only successful renders are added,
        ''' so the list can be shorter than machines and its positions need not match theirs.
        ''' </summary>
        Private Shared Async Function GetTempRender(ByVal [operator] As String, ByVal machines As List(Of LogMachine), ByVal day As Date, ByVal customColumns As List(Of CustomColumn)) As Task(Of List(Of String))
            Dim paths As New List(Of String)
            For Each machine In machines
                Dim tempFile = File.GetUniqueTempFile(".png")
                If Await RenderChart(tempFile, [operator], machine, day, customColumns) Then
                    paths.Add(tempFile)
                End If
            Next
            Return paths
        End Function

        ''' <summary>
        ''' Lines, events and adjustments are kept only when their operator matches after
        ''' lowercasing and trimming both sides. Waypoints and statistics are not filtered. Events
        ''' get a distance of 0 here, unlike the public overload.
        ''' </summary>
        Private Shared Async Function RenderChart(ByVal path As String, ByVal [operator] As String, ByVal machine As LogMachine, ByVal day As Date, ByVal customColumns As List(Of CustomColumn)) As Task(Of Boolean)
            ' Get day stats.
            Dim dayStatsTask = Database.QueryStatistics(machine, day)

            ' dayStatsTask was started before these synchronous queries and is awaited only after
            ' them.
            Dim lines = Database.QueryValvobexLogLines(machine, day).Where(Function(l) l.Operator.ToLower.Trim = [operator].ToLower.Trim).ToList

            ' Returning False before any file is created means no image exists for an operator who
            ' has no lines that day.
            If Not lines.Any Then Return False

            Dim events = Database.QueryValvobexLogEvents(machine, day).Where(Function(e) e.Operator.ToLower.Trim = [operator].ToLower.Trim).ToList
            Dim waypoints = Database.QueryValvobexLogWaypoints(machine, day).ToList

            ' Create chart.
            Dim dayStats = Await dayStatsTask
            Dim dayEvents As New List(Of ValvobexLogEventViewModel)
            Dim logEvents = events.Select(Function(e) New ValvobexLogDatabaseEventViewModel(e, 0, False)).ToList
            dayEvents.AddRange(logEvents)
            Dim adjustments = Database.QueryValvobexLogEventAdjustments(machine, day).Where(Function(e) e.Operator.ToLower.Trim = [operator].ToLower.Trim).ToList
            Dim logEventAdjustments = adjustments.Select(Function(e) New ValvobexLogTimeAdjustmentEventViewModel(e)).ToList
            dayEvents.AddRange(logEventAdjustments)
            ' Lines alone are not enough: a chart needs at least one event or adjustment.
            If Not dayEvents.Any Then Return False

            Dim viewbox As New Controls.Viewbox
            Dim vm As New PrisaVio.Data.Day.DayViewModel(machine, day, lines, dayEvents, dayStats, waypoints, Nothing)
            Dim chart As PrisaVio.Data.Day.UscChart
            If customColumns IsNot Nothing Then
                chart = New PrisaVio.Data.Day.UscChart(vm, customColumns)
            Else
                chart = New PrisaVio.Data.Day.UscChart(vm)
            End If
            chart.ShowSummaryTable = customColumns IsNot Nothing
            chart.DataContext = vm
            ' An empty Invoke at ContextIdle returns only after work queued at higher priority,
            ' such as data binding and layout, has run. The first lets the chart bind to vm, the
            ' second reflows it at the 512 width, and the third settles the Viewbox layout.
            ' Without them ActualWidth and ActualHeight can be stale or zero.
            chart.Dispatcher.Invoke(Sub()
                                    End Sub, DispatcherPriority.ContextIdle)
            chart.Width = 512
            chart.Dispatcher.Invoke(Sub()
                                    End Sub, DispatcherPriority.ContextIdle)
            viewbox.Child = chart
            ' The chart is never placed in a window, so measuring and arranging it in a Viewbox at
            ' its own RenderSize gives it the layout pass it needs.
            viewbox.Measure(chart.RenderSize)
            viewbox.Arrange(New Rect(New Point(0, 0), chart.RenderSize))
            viewbox.UpdateLayout()
            viewbox.Dispatcher.Invoke(Sub()
                                           End Sub, DispatcherPriority.ContextIdle)

            Dim width As Double = chart.ActualWidth
            Dim height As Double = chart.ActualHeight
            ' WPF units are 1/96 inch, so 300 dpi gives a scale of 3.125. A 512 by 400 chart
            ' becomes a 1600 by 1250 pixel bitmap.
            Dim dpi As Double = 300
            Dim scale As Double = dpi / 96
            Dim bmp As New RenderTargetBitmap(CInt(width * scale), CInt(height * scale), dpi, dpi, Media.PixelFormats.Pbgra32)
            bmp.Render(chart)

            Dim thumbEncoder As BitmapEncoder
            ' The encoder is chosen from the path's extension, ignoring case. Other extensions
            ' throw NotSupportedException before any file is created; GetTempRender always asks
            ' for .png.
            Select Case IO.Path.GetExtension(path).ToLower
                Case ".jpg", ".jpeg"
                    thumbEncoder = New JpegBitmapEncoder()
                Case ".png"
                    thumbEncoder = New PngBitmapEncoder
                Case Else
                    Throw New NotSupportedException
            End Select

            thumbEncoder.Frames.Add(BitmapFrame.Create(bmp))
            ' IO.File.Create replaces any existing file at the path.
            Using fs = IO.File.Create(path)
                thumbEncoder.Save(fs)
            End Using

            Return True
        End Function

        ''' <summary>
        ''' Uses every line, event and adjustment of the machine's day, with no operator filter.
        ''' When customColumns is Nothing, the chart is built without them and its summary table is
        ''' hidden.
        ''' </summary>
        Public Shared Async Function RenderChart(ByVal path As String, ByVal machine As LogMachine, ByVal day As Date, ByVal customColumns As List(Of CustomColumn)) As Task(Of Boolean)
            ' Get day stats.
            Dim dayStatsTask = Database.QueryStatistics(machine, day)

            Dim lines = Database.QueryValvobexLogLines(machine, day).ToList

            If Not lines.Any Then Return False

            Dim events = Database.QueryValvobexLogEvents(machine, day).ToList
            Dim adjustments = Database.QueryValvobexLogEventAdjustments(machine, day).ToList
            Dim waypoints = Database.QueryValvobexLogWaypoints(machine, day).ToList

            ' Create chart.
            Dim dayStats = Await dayStatsTask
            Dim dayEvents As New List(Of ValvobexLogEventViewModel)
            Dim logEvents = events.Select(Function(e)
                                              ' Distance counts only lines strictly inside the
                                              ' event's interval. An event at 08:00 with
                                              ' EventIntervalAsDecimalHours 1.5 uses lines after
                                              ' 08:00 and before 09:30; lines stamped exactly
                                              ' 08:00 or 09:30 are excluded.
                                              Dim distance = ValvobexLogStatistics.ComputeTotalDistance(lines.Where(Function(l) e.TimeStamp < l.TimeStamp AndAlso l.TimeStamp < e.TimeStamp.AddHours(e.EventIntervalAsDecimalHours)))
                                              Return New ValvobexLogDatabaseEventViewModel(e, distance, False)
                                          End Function).ToList
            dayEvents.AddRange(logEvents)
            Dim logEventAdjustments = adjustments.Select(Function(e) New ValvobexLogTimeAdjustmentEventViewModel(e)).ToList
            dayEvents.AddRange(logEventAdjustments)
            If Not dayEvents.Any Then Return False

            Dim viewbox As New Controls.Viewbox
            Dim vm As New PrisaVio.Data.Day.DayViewModel(machine, day, lines, dayEvents, dayStats, waypoints, Nothing)
            Dim chart As PrisaVio.Data.Day.UscChart
            If customColumns IsNot Nothing Then
                chart = New PrisaVio.Data.Day.UscChart(vm, customColumns)
            Else
                chart = New PrisaVio.Data.Day.UscChart(vm)
            End If
            ' The summary table is shown exactly when custom columns were supplied.
            chart.ShowSummaryTable = customColumns IsNot Nothing
            chart.DataContext = vm
            chart.Dispatcher.Invoke(Sub()
                                    End Sub, DispatcherPriority.ContextIdle)
            chart.Width = 512
            chart.Dispatcher.Invoke(Sub()
                                    End Sub, DispatcherPriority.ContextIdle)
            viewbox.Child = chart
            viewbox.Measure(chart.RenderSize)
            viewbox.Arrange(New Rect(New Point(0, 0), chart.RenderSize))
            viewbox.UpdateLayout()
            viewbox.Dispatcher.Invoke(Sub()
                                           End Sub, DispatcherPriority.ContextIdle)

            ' These sizes are read only after the layout passes above, so they reflect the 512
            ' width and the height that layout gives the chart.
            Dim width As Double = chart.ActualWidth
            Dim height As Double = chart.ActualHeight
            Dim dpi As Double = 300
            Dim scale As Double = dpi / 96
            Dim bmp As New RenderTargetBitmap(CInt(width * scale), CInt(height * scale), dpi, dpi, Media.PixelFormats.Pbgra32)
            bmp.Render(chart)

            Dim thumbEncoder As BitmapEncoder
            Select Case IO.Path.GetExtension(path).ToLower
                Case ".jpg", ".jpeg"
                    thumbEncoder = New JpegBitmapEncoder()
                Case ".png"
                    thumbEncoder = New PngBitmapEncoder
                Case Else
                    Throw New NotSupportedException
            End Select

            thumbEncoder.Frames.Add(BitmapFrame.Create(bmp))
            Using fs = IO.File.Create(path)
                thumbEncoder.Save(fs)
            End Using

            Return True
        End Function

        ''' <summary>
        ''' Renders each machine's days one at a time, in week order. The result maps machine to day
        ''' to temporary PNG path and is what ExportToExcel passes to Excel.ExportData. The files
        ''' are not deleted here.
        ''' </summary>
        Private Shared Async Function GetChartByMachines(ByVal machines As List(Of LogMachine), ByVal week As LogWeek, ByVal customColumns As List(Of CustomColumn)) As Task(Of Dictionary(Of LogMachine, Dictionary(Of Date, String)))
            Dim dic As New Dictionary(Of LogMachine, Dictionary(Of Date, String))

            For Each machine In machines
                Dim lstDays As New Dictionary(Of Date, String)
                For Each d In week.Days
                    ' render may be Nothing if the machine hasn't worked this day.
                    Dim render = Await GetTempRender(machine, d, customColumns)
                    If render IsNot Nothing Then
                        lstDays(d) = render
                    End If
                Next

                ' Every machine gets an entry, even an empty one when it had no chart on any day;
                ' a repeated machine overwrites its earlier entry.
                dic(machine) = lstDays
            Next

            Return dic
        End Function
    End Class
End Namespace
