Imports Ionic.Zip
Imports EvneTia
Imports EvneTia.SQLite

Namespace Import
    ''' <summary>
    ''' Imports log files (.gsflogdb, or a .logpkg zip that holds one) and waypoint files into the
    ''' project database, one file after another. A file that fails is kept in ImportErrors and the
    ''' other files go on.
    ''' </summary>
    Public Class ImportValvobexLogTask
        Inherits PrisaVio.Processing.ProcessingTask

        Private ReadOnly _files As List(Of String)
        Private ReadOnly _timeZone As TimeZoneInfo
        Private ReadOnly _latestDatabaseDay As Date
        Private ReadOnly _importEarlierDays As Boolean
        Private ReadOnly _importErrors As New Dictionary(Of String, Exception)

        Protected Overrides ReadOnly Property TaskDisplayName() As String
            Get
                Return My.Resources.ImportationDesDonnées
            End Get
        End Property

        ''' <summary>
        ''' Keyed by file path.
        ''' </summary>
        Public ReadOnly Property ImportErrors() As Dictionary(Of String, Exception)
            Get
                Return _importErrors
            End Get
        End Property

        ''' <summary>
        ''' Days before latestDatabaseDay are left as the database has them, unless importEarlierDays
        ''' is set; Date.MinValue imports every day.
        ''' </summary>
        Public Sub New(files As List(Of String), timeZone As TimeZoneInfo, callerWindow As System.Windows.Window, latestDatabaseDay As Date, importEarlierDays As Boolean)
            MyBase.New(callerWindow)
            _files = files
            _timeZone = timeZone
            _latestDatabaseDay = latestDatabaseDay
            _importEarlierDays = importEarlierDays
        End Sub

        Protected Overrides Sub Validate()

        End Sub

        Protected Overrides Sub CleanUpAfterException()

        End Sub

        Protected Overrides Async Function ExecuteProcessAsync() As Task
            Status = My.Resources.ImportationDesDonnées
            MaxNumberOfSteps = _files.Count
            ResetStep()

            Dim dbMachines = Await Database.QueryDbMachines()

            For Each file In _files
                CancellationTokenSource.Token.ThrowIfCancellationRequested()
                SubStatus = System.IO.Path.GetFileName(file)

                Try
                    If file.ToLower.EndsWith(ValvobexLogFileInfo.GSFLOG_WAYPOINT_SUFFIX.ToLower) Then
                        Await Database.ImportWaypoints(ValvobexLogWaypointParser.ParseValvobexLogWaypointFile(file, _timeZone))
                    Else
                        Await ImportLogFile(file, dbMachines)
                    End If
                Catch ex As Exception
                    _importErrors(file) = ex
                End Try

                PerformStep()
            Next
        End Function

        Private Async Function ImportLogFile(file As String, dbMachines As List(Of DbMachine)) As Task
            ' A .logpkg is a zip whose log database is extracted to a temp folder and parsed there.
            If System.IO.Path.GetExtension(file).ToLower = ".logpkg" Then
                Using archive = New ZipFile(file)
                    Dim logEntry = archive.Entries.First(Function(entry) entry.FileName.ToLower.EndsWith(".gsflogdb"))
                    Dim tempDirectory = PrisaVio.File.CreateAndGetUniqueTempFolder()
                    logEntry.Extract(tempDirectory)
                    file = System.IO.Path.Combine(tempDirectory, logEntry.FileName)
                End Using
            End If

            ' Nothing when the file has no lines.
            Dim parseResults = ValvobexLogParser.ParseLogDBFile(file, _timeZone, dbMachines)
            If parseResults Is Nothing Then Return

            ' The day's user entries (comments, approver, additional time, kept events) stay as stored.
            For Each parseResult In parseResults.Where(Function(r) _importEarlierDays OrElse r.Statistics.Date >= _latestDatabaseDay)
                Await Database.ImportLogData(parseResult, True)
                If My.Settings.AutoSplitDayOnImport Then
                    Await Data.DataViewModel.AutoSplitInterval(New LogMachine(parseResult.Statistics.MachineID, parseResult.Statistics.MachineName), parseResult.Statistics.Date, False)
                End If
            Next
        End Function

    End Class
End Namespace
